' Part of CGasMeter that turns raw byte data from the meter into typed values and assembles and
' prints calibration certificates. ConvertDetailedTestBytes walks a BinaryReader through one
' detailed test record in a fixed field order, fills a GasTestType, and hands the repeated
' gas-reading and limit blocks to ReadGasData and ReadGasDataLimits. The shared helpers decode
' little-endian integers and zero-terminated code page 1252 strings, and also write
' zero-terminated strings and check gas values. The certificate functions first query the device
' to fill the CalibCertGas or CalibCertSmoke members, then copy them out.
' PrintGasCalibrationCertificate renders a certificate as an HTML page.
Imports AutoGasLib
Imports System.Drawing.Printing
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Partial Public Class CGasMeter




    ''' <summary>
    ''' Decodes one detailed test record into gTest, creating gTest if it is Nothing. Fields are
    ''' read strictly in sequence with no offsets or length checks, so every read must match the
    ''' record layout exactly. Skipping or reordering a read shifts every later field. datalen is
    ''' not consulted.
    ''' </summary>
    Private Sub ConvertDetailedTestBytes(ByRef gTest As GasTestType, ByRef TestDataBytes As Byte(), _
                              ByVal datalen As Integer)

        Dim d, m, mi, s, ms, y As Integer
        Dim tmp_bytes() As Byte = New Byte(107) {}
        Dim val16u As UInt16
        Dim ms_stream As MemoryStream = Nothing
        Dim tr_stream As BinaryReader = Nothing

        ' Empty input or input shorter than the two-byte version field leaves gTest untouched, and
        ' it is not created either.
        If (TestDataBytes Is Nothing) OrElse (TestDataBytes.Length < 2) Then Exit Sub

        Try
            ms_stream = New MemoryStream(TestDataBytes)
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            tr_stream = New BinaryReader(ms_stream)
        Catch ex As Exception
            GoTo gdt_end
        End Try

        If gTest Is Nothing Then gTest = New GasTestType
        ' Past this point, a read beyond the end of the buffer raises an exception to the caller.
        ' Nothing inside the With block catches it.
        With gTest
            'Read Stream Version
            val16u = tr_stream.ReadUInt16()
            .VersionNo = val16u

            'Measurement Data
            .TestNumber = tr_stream.ReadUInt32
            tmp_bytes = tr_stream.ReadBytes(16)
            .MotTestNumber = bytesToString(tmp_bytes, 0, 16)
            tmp_bytes = tr_stream.ReadBytes(32)
            .Examiner.Name = bytesToString(tmp_bytes, 0, 32)
            With .VtsInfo
                tmp_bytes = tr_stream.ReadBytes(30)
                .Name = bytesToString(tmp_bytes, 0, 30)
                tmp_bytes = tr_stream.ReadBytes(50)
                .Address = bytesToString(tmp_bytes, 0, 50)
                tmp_bytes = tr_stream.ReadBytes(11)
                .Number = bytesToString(tmp_bytes, 0, 11)
            End With
            ' Only records of version 3 or later carry the 4-byte meter serial and 1-byte model.
            ' For older records both are zeroed so that no stale meter identity is left in a
            ' reused gTest.
            If .VersionNo >= 3 Then
                .Meter.meterSerial = tr_stream.ReadUInt32
                .Meter.meterModel = CType(tr_stream.ReadByte, DEV_MODELTYPE)
            Else
                .Meter.meterSerial = 0
                .Meter.meterModel = 0
            End If
            ' Byte offsets so far: 2 version + 4 test number + 16 + 32 + 30 + 50 + 11 string bytes
            ' = 145. The status byte therefore sits at offset 145 for records below version 3 and
            ' at 150 for later ones.
            .TestStatus = CType(tr_stream.ReadByte, GTTestStatus)
            .Method = CType(tr_stream.ReadByte, GTMethod)
            .Procedure = CType(tr_stream.ReadByte, GTProcedure)
            .YearDiv = CType(tr_stream.ReadByte, GTYearDiv)
            .RpmSource = CType(tr_stream.ReadByte, GTRpmType)
            .IdleSpeedCheck = CType(tr_stream.ReadByte, GTIdleSpeedCheck)
            .SmokeType = CType(tr_stream.ReadByte, GTSmokeType)
            .TempCheckMethod = CType(tr_stream.ReadByte, GTTempCheckType)
            .RepeatCount = tr_stream.ReadByte
            .Duration = tr_stream.ReadUInt32
            'Date Time
            'TEST TIME
            d = tr_stream.ReadByte 'day
            mi = tr_stream.ReadByte 'month
            y = tr_stream.ReadUInt16 'year
            ' Small years have 0x700 ORed in. Example: 230 (0xE6) becomes 0x7E6 = 2022. Because
            ' this is a bitwise OR and not an addition, any year whose bits overlap 0x700 is
            ' changed differently.
            If y < 1000 Then y = y Or &H700
            s = tr_stream.ReadByte 'sec
            m = tr_stream.ReadByte 'min
            ms = tr_stream.ReadByte 'hr
            ' The three bytes after the year go to the Date constructor in the order they were
            ' read, as its hour, minute and second arguments. An impossible combination throws,
            ' and the Catch leaves TestDateTime at its previous value.
            Try
                .TestDateTime = New Date(y, mi, d, s, m, ms)
            Catch ex As Exception
            End Try
            'CAL TIME
            d = tr_stream.ReadByte 'day
            mi = tr_stream.ReadByte 'month
            ' The calibration year gets no small-year adjustment. A bad date again leaves
            ' CalibrationDate unchanged.
            y = tr_stream.ReadUInt16
            s = tr_stream.ReadByte 'sec
            m = tr_stream.ReadByte 'min
            ms = tr_stream.ReadByte 'hr
            Try
                .CalibrationDate = New Date(y, mi, d, s, m, ms)
            Catch ex As Exception
            End Try

            With .Vehicle
                tmp_bytes = tr_stream.ReadBytes(32)
                .customer.Name = bytesToString(tmp_bytes, 0, 32)
                tmp_bytes = tr_stream.ReadBytes(32)
                .rego = bytesToString(tmp_bytes, 0, 32)
                tmp_bytes = tr_stream.ReadBytes(32)
                .vin = bytesToString(tmp_bytes, 0, 32)
                tmp_bytes = tr_stream.ReadBytes(32)
                .make = bytesToString(tmp_bytes, 0, 32)
                tmp_bytes = tr_stream.ReadBytes(32)
                .model = bytesToString(tmp_bytes, 0, 32)
                tmp_bytes = tr_stream.ReadBytes(32)
                .series = bytesToString(tmp_bytes, 0, 32)
                .year = tr_stream.ReadInt16
                .odometerKm = tr_stream.ReadInt32
                .fuel = CType(tr_stream.ReadByte, GTFuelType)
                .cylinders = CType(tr_stream.ReadByte, GTEngineType)
                .strokes = CType(tr_stream.ReadByte, GTEngineStroke)
                .engineSizeCc = tr_stream.ReadSingle
            End With

            ' Three single-byte verdicts are followed by three five-byte GTResultItem blocks. Each
            ' block is created new here, so no result from an earlier decode survives.
            With .Results
                .Overall = CType(tr_stream.ReadByte, GTResult)
                .SmokeLevel = CType(tr_stream.ReadByte, GTResult)
                .IdleSpeed = CType(tr_stream.ReadByte, GTResult)

                .Idle = New GTResultItem
                With .Idle
                    .Overall = CType(tr_stream.ReadByte, GTResult)
                    .Rpm = CType(tr_stream.ReadByte, GTResult)
                    .Co = CType(tr_stream.ReadByte, GTResult)
                    .Hc = CType(tr_stream.ReadByte, GTResult)
                    .Lambda = CType(tr_stream.ReadByte, GTResult)
                End With
                .FastIdle = New GTResultItem
                With .FastIdle
                    .Overall = CType(tr_stream.ReadByte, GTResult)
                    .Rpm = CType(tr_stream.ReadByte, GTResult)
                    .Co = CType(tr_stream.ReadByte, GTResult)
                    .Hc = CType(tr_stream.ReadByte, GTResult)
                    .Lambda = CType(tr_stream.ReadByte, GTResult)
                End With
                .FastIdle2 = New GTResultItem
                With .FastIdle2
                    .Overall = CType(tr_stream.ReadByte, GTResult)
                    .Rpm = CType(tr_stream.ReadByte, GTResult)
                    .Co = CType(tr_stream.ReadByte, GTResult)
                    .Hc = CType(tr_stream.ReadByte, GTResult)
                    .Lambda = CType(tr_stream.ReadByte, GTResult)
                End With
            End With

            ' Five 45-byte reading blocks and then two 72-byte limit blocks end the record. Their
            ' order is part of the layout.
            ReadGasData(.Meas.InitData, tr_stream)
            ReadGasData(.Meas.IdleData, tr_stream)
            ReadGasData(.Meas.FastIdle1Data, tr_stream)
            ReadGasData(.Meas.FastIdle2Data, tr_stream)
            ReadGasData(.Meas.FinalData, tr_stream)

            ReadGasDataLimits(.Limits.Idle, tr_stream)
            ReadGasDataLimits(.Limits.FastIdle, tr_stream)
        End With

' Reached normally, or directly when the BinaryReader cannot be created. Closing the reader and
' the stream releases both.
gdt_end:
        If Not (tr_stream Is Nothing) Then tr_stream.Close()
        If Not (ms_stream Is Nothing) Then ms_stream.Close()

    End Sub

    ''' <summary>
    ''' Reads one 45-byte block: eleven 4-byte singles then one validity byte. On Error Resume Next
    ''' makes a failed read skip only that field and carry on with the next one.
    ''' </summary>
    Private Sub ReadGasData(ByRef gdata As GTGasData, ByRef bs As System.IO.BinaryReader)
        On Error Resume Next
        With gdata
            .Co = bs.ReadSingle
            .Co2 = bs.ReadSingle
            .O2 = bs.ReadSingle
            .Hc = bs.ReadSingle
            .Nox = bs.ReadSingle
            .Lambda = bs.ReadSingle
            .Afr = bs.ReadSingle
            .Rpm = bs.ReadSingle
            .Oil = bs.ReadSingle
            .Pef = bs.ReadSingle
            .Dummy = bs.ReadSingle
            .IsValid = bs.ReadByte
        End With
    End Sub
    ''' <summary>
    ''' Reads one 72-byte block of nine min/max single pairs, in the order oil, rpm, CO, CO2, O2,
    ''' HC, NOx, lambda, smoke opacity. A failed read skips just that field.
    ''' </summary>
    Private Sub ReadGasDataLimits(ByRef gdata As GTGasDataLimit, ByRef bs As System.IO.BinaryReader)
        On Error Resume Next
        With gdata
            .Oil.MinLimit = bs.ReadSingle
            .Oil.MaxLimit = bs.ReadSingle
            .Rpm.MinLimit = bs.ReadSingle
            .Rpm.MaxLimit = bs.ReadSingle
            .Co.MinLimit = bs.ReadSingle
            .Co.MaxLimit = bs.ReadSingle
            .Co2.MinLimit = bs.ReadSingle
            .Co2.MaxLimit = bs.ReadSingle
            .O2.MinLimit = bs.ReadSingle
            .O2.MaxLimit = bs.ReadSingle
            .Hc.MinLimit = bs.ReadSingle
            .Hc.MaxLimit = bs.ReadSingle
            .Nox.MinLimit = bs.ReadSingle
            .Nox.MaxLimit = bs.ReadSingle
            .Lambda.MinLimit = bs.ReadSingle
            .Lambda.MaxLimit = bs.ReadSingle
            .SmokeOpacity.MinLimit = bs.ReadSingle
            .SmokeOpacity.MaxLimit = bs.ReadSingle
        End With
    End Sub

    Function GetCommStream() As CComStream
        Return Me.CommObj
    End Function
    ''' <summary>
    ''' Encodes str with AscEncoding into dest starting at index, appends a zero terminator, and
    ''' returns the index just past it. Example: "AB" at index 5 fills 5 and 6, writes 0 at 7 and
    ''' returns 8. dest must be large enough. The Short index limits positions to 32767.
    ''' </summary>
    Private Function CopyStrBytes(ByRef dest() As Byte, ByVal index As Short, ByVal str As String) As Short
        On Error Resume Next
        Dim b() As Byte = Me.AscEncoding.GetBytes(str)
        Dim i As Short

        If Not (b Is Nothing) Then
            For i = 0 To b.Length - 1
                dest(index) = b(i) : index += 1
            Next
        End If
        ' The terminator is written even for an empty or unencodable string, so a reader scanning
        ' for zero always stops here.
        dest(index) = 0
        Return index + 1
    End Function
    ''' <summary>
    ''' True when the masked bits agree between value1 and value2 and that shared state equals
    ''' currState. Example with bits = 4: 5 and 4 with currState True gives True. With bits = 2,
    ''' both values have the bit clear, so currState False gives True. With a multi-bit mask, any
    ''' set bit counts as set.
    ''' </summary>
    Private Function MatchBits(ByVal value1 As UInteger, ByVal value2 As UInteger, _
                                          ByVal bits As Integer, ByVal currState As Boolean) As Boolean
        On Error Resume Next

        Dim res As Boolean = False

        If (value1 And bits) Then
            If (value2 And bits) Then
                If (currState) Then res = True
            End If
        Else
            If (value2 And bits) = 0 Then
                If Not currState Then res = True
            End If
        End If
        Return res

    End Function
    ''' <summary>
    ''' Builds an unsigned 16-bit value from two bytes, low byte first, and optionally divides it.
    ''' Example: 0x10, 0x27 gives 10000, and with div 100 gives 100. A div of zero means no scaling.
    ''' </summary>
    Public Shared Function UShortToSingle(ByRef bytes() As Byte, ByVal Index As Integer, Optional ByVal div As Single = 0) As Single
        On Error Resume Next
        Dim v As UInt16
        Dim res As Single
        If (bytes.Length < Index - 1) Then
            Return 0
        End If
        v = bytes(Index) Or (CType(bytes(Index + 1), UInt16) << 8)
        res = CType(v, Single)

        If div <> 0 Then
            res /= div
        End If
        Return res

    End Function
    ''' <summary>
    ''' Reads a little-endian 32-bit value. It returns 0 unless the array holds at least Index + 4
    ''' bytes. Example: 0, 1, 0, 0 gives 256.
    ''' </summary>
    Public Shared Function bytesToUInt32(ByRef bytes() As Byte, ByVal Index As Integer) As UInt32
        On Error Resume Next
        If Index + 4 > bytes.Length Then Return 0
        Dim res As UInt32 = bytes(Index)
        res = res Or (CType(bytes(Index + 1), UInt32) << 8)
        res = res Or (CType(bytes(Index + 2), UInt32) << 16)
        res = res Or (CType(bytes(Index + 3), UInt32) << 24)
        Return res
    End Function
    ''' <summary>
    ''' Decodes at most Length bytes from Index, stopping at the first zero byte, using code page
    ''' 1252.
    ''' </summary>
    Public Shared Function bytesToString(ByRef bytes() As Byte, ByVal Index As Integer, ByVal Length As Integer) As String
        On Error Resume Next
        Dim i As Short


        ' Length is cut to the terminator position. Example: 41 42 00 43 with Length 4 scans to i
        ' = 2 and decodes "AB".
        For i = 0 To Length - 1
            If bytes(Index + i) = 0 Then
                Length = i
                Exit For
            End If
        Next
        ' A zero in the first byte, or a Length of zero, gives an empty string.
        If Length < 1 Then Return ""
        Return System.Text.Encoding.GetEncoding(1252).GetString(bytes, Index, Length)
    End Function
    ''' <summary>
    ''' Reads a zero-terminated string from the reader's current position. The terminator is
    ''' consumed but not decoded.
    ''' </summary>
    Public Shared Function bytesToString(ByVal reader As BinaryReader) As String
        Dim ret As String = ""
        Dim buf() As Byte = New Byte(255) {}
        Dim count As Integer = 0
        ' Stops at end of stream or after 256 bytes, whichever comes first. At the 256-byte limit,
        ' no terminator is consumed and the reader is left on the next byte.
        While reader.BaseStream.Position < reader.BaseStream.Length
            buf(count) = reader.ReadByte : count += 1
            If buf(count - 1) = 0 Then
                count -= 1 : Exit While
            End If
            If count >= buf.Length Then
                Exit While
            End If
        End While
        If count > 0 Then
            ret = System.Text.Encoding.GetEncoding(1252).GetString(buf, 0, count)
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Same decode, but an empty result becomes "0" so callers can parse it as a number.
    ''' </summary>
    Public Shared Function bytesToStringNum(ByRef bytes() As Byte, ByVal Index As Integer, ByVal Length As Integer) As String
        Dim ret As String = bytesToString(bytes, Index, Length)
        If ret.Length = 0 Then ret = "0"
        Return ret
    End Function

    ''' <summary>
    ''' -32000 marks any gas value as invalid.
    ''' </summary>
    Public Shared Function IsGasValueValid(ByVal gastype As GasFields, ByVal value As Single) As Boolean
        On Error Resume Next
        If value = -32000 Then
            Return False
        End If
        ' For NOx, -100 and anything above 130 are invalid. For oil, only -100 is. Every other gas
        ' is valid unless it is -32000.
        If gastype = GasFields.NOX Then
            If value = -100 Then Return False
            If value > 130 Then Return False
        ElseIf gastype = GasFields.OIL Then
            If value = -100 Then Return False
        End If
        Return True
    End Function

    Private Sub DebugOut(ByVal header As String, Optional ByVal msg As String = "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Fills the CalibCertGas member from device queries and copies it to certOut. The device info
    ''' is copied in first.
    ''' </summary>
    Public Function GetGasCalibrationCertificate(ByRef certOut As GasCalibCert) As GasCode
        On Error Resume Next
        Dim res As GasCode

        Me.CalibCertGas.deviceInfo = Me.GasDeviceInfo
        ' The result of the calibration request is not checked. Only the bench-info request
        ' decides failure.
        Me.ReqInfoGasCalibration()
        res = Me.ReqInfoGasBenchDeviceInfo
        ' On failure, certOut is not assigned and the bench request's code is returned.
        If (res <> GasCode.R_OK) Then Return res

        Me.CalibCertGas.gasBenchBoard = Me.GasBenchInfo
        ' The model type is overwritten with DevModelType after the bench info is attached.
        Me.CalibCertGas.deviceInfo.modelType = Me.DevModelType

        certOut = Me.CalibCertGas
        Return res

    End Function

    ''' <summary>
    ''' LPG uses a fixed factor of 0.3. Every other fuel takes the Pef of the current GasData.
    ''' </summary>
    Function GetPef(ByVal fuel As GTFuelType) As Single
        If fuel = GTFuelType.LPG Then
            Return 0.3
        Else
            Return GasData.Pef
        End If

    End Function
    ''' <summary>
    ''' Device info is copied first. If the smoke calibration request fails, Failure is returned and
    ''' certOut is not assigned.
    ''' </summary>
    Public Function GetSmokeCalibrationCertificate(ByRef certOut As SmokeCalibCert) As GasCode
        On Error Resume Next
        Me.CalibCertSmoke.deviceInfo = Me.GasDeviceInfo
        If Not Me.ReqInfoSmokeCalibration() Then Return GasCode.Failure

        certOut = Me.CalibCertSmoke

        Return GasCode.R_OK

    End Function
    ''' <summary>
    ''' Renders certIn as an HTML page into a new StringBuilder assigned to htmlDoc. It returns R_OK
    ''' whenever it finishes.
    ''' </summary>
    Shared Function PrintGasCalibrationCertificate(ByRef htmlDoc As StringBuilder, ByRef certIn As GasCalibCert, ByVal ambient As AmbientCondition) As GasCode
        Dim hdrColor As String = Chr(34) & "#aaaaaa" & Chr(34)
        Dim rowColor As String = Chr(34) & "#eeeeee" & Chr(34)
        Dim pef1, pef2, pef3 As Single

        ' Ambient values stored in the certificate take priority over the argument, but only when
        ' they are valid. With neither present, a default AmbientCondition is used, and the
        ' ambient table is printed only if that default reports itself valid.
        If Not (certIn.ambient Is Nothing) AndAlso certIn.ambient.IsValid Then
            ambient = certIn.ambient
        End If
        If ambient Is Nothing Then
            ambient = New AmbientCondition()
        End If
        ' Calculate runs before anything is printed, so the figures it derives, such as the result
        ' and expiry, are current in the output.
        certIn.Calculate()

        ' Replacing htmlDoc discards anything the caller passed in.
        htmlDoc = New System.Text.StringBuilder("")
        With certIn
            pef1 = .beforeCalib.Pef
            pef2 = .afterCalib.Pef
            pef3 = .refData.Pef
            ' Factors outside the open range 0 to 1, including 0 and 1 themselves, fall back to
            ' 0.53. This also prevents division by zero in the HC cells below.
            If pef1 <= 0 Or pef1 >= 1 Then pef1 = 0.53
            If pef2 <= 0 Or pef2 >= 1 Then pef2 = 0.53
            If pef3 <= 0 Or pef3 >= 1 Then pef3 = 0.53
            htmlDoc.Append("<html><head><title>Calibration certifcate for SN#" & .deviceInfo.serialNo & "</title></head>" & Chr(13) & Chr(10))
            htmlDoc.Append("<body>" & Chr(13) & Chr(10))
            htmlDoc.Append("<basefont face=" & Chr(34) & "Arial" & Chr(34) & " size=1>" & Chr(13) & Chr(10))
            htmlDoc.Append("<h1>" & "Gas Analyser Calibration" & "</h1>" & Chr(13) & Chr(10))
            htmlDoc.Append("<h2>" & "Certificate for SN#" & .deviceInfo.serialNo & "</h2>" & Chr(13) & Chr(10))
            htmlDoc.Append("<p>")
            htmlDoc.Append("<b>Print Date: </b>" & Now.ToString & "<br>" & Chr(13) & Chr(10))
            htmlDoc.Append("</p>")
            htmlDoc.Append("<table border=0 width=" & Chr(34) & "100%" & Chr(34) & ">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & ">")
            htmlDoc.Append("<h3>" & "Gas Meter Information" & "</h3>")
            htmlDoc.Append("<table border=0 width=" & Chr(34) & "100%" & Chr(34) & ">")
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Manufacturer</td><td>" & .deviceInfo.manufacturer & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Product</td><td>" & "Exhaust Gas Analyser" & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Model</td><td>" & GetModelTypeStr(.deviceInfo.modelType) & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Serial No</td><td>" & .deviceInfo.serialNo & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">F/W Version</td><td>" & .deviceInfo.versionNo.ToString("0.00") & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))
            htmlDoc.Append("</td>")
            htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & ">")
            htmlDoc.Append("<h3>Gas Bench Board</h3>")
            htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "100%" & Chr(34) & ">")
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Serial No</td><td>" & .gasBenchBoard.SerialNo & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Version</td><td>" & .gasBenchBoard.VersionNo & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Build Date</td><td>" & .gasBenchBoard.BuildDate & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))
            htmlDoc.Append("</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("</table>")

            If ambient.IsValid Then
                htmlDoc.Append("<h4>Ambient Conditions</h4>")
                htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "90%" & Chr(34) & ">")
                htmlDoc.Append("<tr>")
                htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & " bgColor=" & rowColor & ">Temperature</td>")
                htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & " bgColor=" & rowColor & ">Pressure</td>")
                htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & " bgColor=" & rowColor & ">Humidity</td>")
                htmlDoc.Append("</tr>")
                htmlDoc.Append("<tr>")
                htmlDoc.Append("<td>" & ambient.temperature.ToString("0") & " °C</td>")
                htmlDoc.Append("<td>" & ambient.pressure.ToString("0") & " mBar</td>")
                htmlDoc.Append("<td>" & ambient.humidity.ToString("0") & " %</td>")
                htmlDoc.Append("</tr>")
                htmlDoc.Append("</table>")
            End If

            htmlDoc.Append("<h4>Sensor Installation</h4>")
            htmlDoc.Append("<table border=0 width=" & Chr(34) & "100%" & Chr(34) & ">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & ">")
            htmlDoc.Append("<table border=0>")
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Sensor</td><td>" & "O2 Sensor" & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Installation Date</td><td>" & .o2SensorInstallDate.InstallDate.ToShortDateString & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))
            htmlDoc.Append("</td>")
            ' The NOx sensor column is left out for the four-gas model.
            If .model <> DEV_MODELTYPE.FOURGAS Then
                htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & ">")
                htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & ">")
                htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Sensor</td><td>" & "NOx Sensor" & "</td></tr>" & Chr(13) & Chr(10))
                htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Installation Date</td><td>" & .noxSensorInstallDate.InstallDate.ToShortDateString & "</td></tr>" & Chr(13) & Chr(10))
                htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))
                htmlDoc.Append("</td>")
            End If
            htmlDoc.Append("<td valign=" & Chr(34) & "top" & Chr(34) & ">")
            htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & ">")
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Sensor</td><td>" & "Temperature Sensor" & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td bgColor=" & rowColor & ">Calibration Date</td><td>" & .tempCalib.calDate.ToShortDateString & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))
            htmlDoc.Append("</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("</table>")

            htmlDoc.Append("<h3>Calibration Details</h3>")
            htmlDoc.Append("<h4>Reference Gas</h4>")
            htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "90%" & Chr(34) & ">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>CO</b></td>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>CO2</b></td>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>HC</b></td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_CO, .refData.Co) & "</td>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_CO2, .refData.Co2) & "</td>")
            ' HC is divided by the factor to show a propane figure. Example: 530 with factor 0.53
            ' prints 1000.
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_HC, .refData.Hc / pef3) & " (propane)</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))

            htmlDoc.Append("<h4>Before Calibration</h4>")
            htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "90%" & Chr(34) & ">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>CO</b></td>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>CO2</b></td>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>HC</b></td>")
            htmlDoc.Append("</tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_CO, .beforeCalib.Co) & "</td>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_CO2, .beforeCalib.Co2) & "</td>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_HC, .beforeCalib.Hc / pef1) & " (propane)</td>")
            htmlDoc.Append("</tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))

            htmlDoc.Append("<h4>After Calibration</h4>")
            htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "90%" & Chr(34) & ">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>CO</b></td>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>CO2</b></td>")
            htmlDoc.Append("<td bgcolor=" & hdrColor & " withd=" & Chr(34) & "30%" & Chr(34) & "><b>HC</b></td>")
            htmlDoc.Append("</tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_CO, .afterCalib.Co) & "</td>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_CO2, .afterCalib.Co2) & "</td>")
            htmlDoc.Append("<td>" & GasTestType.PrintGas(GasFields.SN_HC, .afterCalib.Hc / pef2) & " (propane)</td>")
            htmlDoc.Append("</tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("</table>" & Chr(13) & Chr(10) & Chr(13) & Chr(10))

            htmlDoc.Append("<hr>")
            htmlDoc.Append("<table border=" & Chr(34) & "0" & Chr(34) & " width=" & Chr(34) & "600" & Chr(34) & ">")
            htmlDoc.Append("<tr><td><b>Expanded Uncertainty:</b></td><td>1.08%</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td><b>Calibration Date:</b></td><td>" & .calDate.ToLongDateString & " at " & .calDate.ToShortTimeString & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td><b>Calibration Due:</b></td><td>" & .expiry.ToLongDateString & "</td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("<tr><td><b>Result:</b></td><td>" & GetCalibResultStr(.result))
            ' Any result other than PASS gets the "not within" wording.
            If .result = GasCalibResult.PASS Then
                htmlDoc.Append(" (within ±3% rel)")
            Else
                htmlDoc.Append(" (not within ±3% rel)")
            End If
            htmlDoc.Append(" </td></tr>" & Chr(13) & Chr(10))
            htmlDoc.Append("</table>")
            htmlDoc.Append("<p>&nbsp;</p>")

            htmlDoc.Append("</body>" & Chr(13) & Chr(10))
            htmlDoc.Append("</html>" & Chr(13) & Chr(10))
        End With
        Return GasCode.R_OK

    End Function

End Class
