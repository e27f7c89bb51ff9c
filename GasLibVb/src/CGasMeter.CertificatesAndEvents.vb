' Builds an HTML calibration certificate for a diesel smoke meter, and exchanges small binary
' command packets with the gas analyser through SendCommand. The certificate is plain string
' assembly into a StringBuilder supplied by the caller, with GetCalibResultStr turning the stored
' result into text. Each command method follows one pattern: pack a leading flag byte and any
' payload, call SendCommand, and on reads copy Single values at fixed offsets into the shared
' GasBenchOffsetFormula or GasBenchOtherSettings state. ReqUIStatus polls for a remote UI message,
' stores it in RemoteUIMsg and raises NewUiMessage.
Imports System.IO
Imports System.Text
Imports AutoGasLib
Imports AutoGasLib.GasTestType

Partial Public Class CGasMeter


    ''' <summary>
    ''' htmlDoc is replaced with a new builder, so the caller gets the document back through the
    ''' ByRef argument. The return value is always GC_OK. Sections come in a fixed order: title and
    ''' print time, device identity, environmental readings, one row per calibration point, then the
    ''' summary.
    ''' </summary>
    Public Shared Function PrintSmokeCalibrationCertificate(ByRef htmlDoc As StringBuilder, ByRef certIn As SmokeCalibCert) As GasCode
        ' The colour strings carry their own double quotes, so concatenation yields an attribute
        ' such as bgColor="#eeeeee".
        Dim FgBodyColor = """#aaaaaa"""
        Dim TbBodyColor = """#eeeeee"""

        htmlDoc = New StringBuilder("")
        With certIn
            htmlDoc.Append("<html><head><title>Calibration certifcate for SN#" & .serialNo & "</title></head>" & vbNewLine)

            htmlDoc.Append("<body>" & vbNewLine)
            htmlDoc.Append("<basefont face=""Arial"" size=1>" & vbCrLf)

            htmlDoc.Append("<h1>Diesel Smoke Meter Calibration</h1>" & vbCrLf)
            htmlDoc.Append("<h2>Certificate for SN#" & .serialNo & "</h2>" & vbCrLf)

            htmlDoc.Append("<p>")
            ' Print Date is the time the document is generated, in the current culture's format,
            ' and is separate from the calibration date in the summary.
            htmlDoc.Append("<b>Print Date: </b>" & Now.ToString() & "<br>" & vbCrLf)
            htmlDoc.Append("</p>")

            htmlDoc.Append("<table border=0 width=""100%"">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td valign=""top"">")

            htmlDoc.Append("<h3>Smoke Meter Information</h3>")

            htmlDoc.Append("<table border=0 width=""100%"">")
            htmlDoc.Append("<tr><td bgColor=" & TbBodyColor & ">Manufacturer</td><td>" & .deviceInfo.manufacturer & "</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td bgColor=" & TbBodyColor & ">Product</td><td>Diesel Smoke Meter</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td bgColor=" & TbBodyColor & ">Model</td><td>Auto Smoke</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td bgColor=" & TbBodyColor & ">Smoke Meter Serial No</td><td>" & .serialNo & "</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td bgColor=" & TbBodyColor & ">Smoke Bench Serial No</td><td>" & .benchSerialNo & "</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td bgColor=" & TbBodyColor & ">Gas Analyser Serial No</td><td>" & .deviceInfo.serialNo & "</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td bgColor=" & TbBodyColor & ">Gas Analyser F/W Version</td><td>" & .deviceInfo.versionNo.ToString("0.00") & "</td></tr>" & vbCrLf)
            htmlDoc.Append("</table>" & vbCrLf & vbCrLf)

            htmlDoc.Append("</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("</table>")

            'Environmental Conditions
            htmlDoc.Append("<h3>Environmental Conditions</h3>")
            htmlDoc.Append("<table border=""0"">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & TbBodyColor & "><b>Ambient Temperature</b></td>")
            htmlDoc.Append("<td>" & .ambientTemperature.ToString() & " °C" & "</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & TbBodyColor & "><b>Detector Temperature</b></td>")
            htmlDoc.Append("<td>" & .detectorTemperature.ToString() & " °C" & "</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & TbBodyColor & "><b>Gas Temperature</b></td>")
            htmlDoc.Append("<td>" & .gasTemperature.ToString() & " °C" & "</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & TbBodyColor & "><b>Tube Temperature</b></td>")
            htmlDoc.Append("<td>" & .tubeTemperature.ToString() & " °C" & "</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & TbBodyColor & "><b>Window Factor</b></td>")
            htmlDoc.Append("<td>" & .windowFactor.ToString() & " % clean" & "</td>")
            htmlDoc.Append("</tr>")
            htmlDoc.Append("</table>")

            htmlDoc.Append("<br><br><br>")
            ' Points detail
            htmlDoc.Append("<h3>Calibration Details</h3>")

            htmlDoc.Append("<table border=""0"" width=""90%"">")
            htmlDoc.Append("<tr>")
            htmlDoc.Append("<td bgcolor=" & FgBodyColor & " withd=""30%""><b>No</b></td>")
            htmlDoc.Append("<td bgcolor=" & FgBodyColor & " withd=""30%""><b>Reference</b></td>")
            htmlDoc.Append("<td bgcolor=" & FgBodyColor & " withd=""30%""><b>Measured</b></td>")
            htmlDoc.Append("</tr>")

            ' Rows are numbered from 1 although the list is zero-based, and an empty points list
            ' leaves only the header row. Each cell shows opacity with the derived absorption in
            ' parentheses: reference values first, then corrected measured values.
            For i = 0 To .points.Count - 1
                Dim point = .points(i)

                htmlDoc.Append("<tr>")
                htmlDoc.Append("<td>" & Convert.ToInt32(i + 1).ToString() & "</td>")
                htmlDoc.Append("<td>" & PrintGas(GasFields.SMOKEOPACITY, point.referenceOpacity) & " (" & PrintGas(GasFields.SMOKEABSORPTION, CSng(Units.GetAbsorption(point.referenceOpacity, Units.EOPL_215_UNFILTERED))) & ")</td>")
                htmlDoc.Append("<td>" & PrintGas(GasFields.SMOKEOPACITY, point.correctedOpacity) & " (" & PrintGas(GasFields.SMOKEABSORPTION, CSng(Units.GetAbsorption(point.correctedOpacity, Units.EOPL_215_UNFILTERED))) & ")</td>")
                htmlDoc.Append("</tr>")
            Next

            htmlDoc.Append("</table>" & vbCrLf & vbCrLf)

            htmlDoc.Append("<hr>")
            ' print summary
            htmlDoc.Append("<table border=""0"" width=""600"">")
            htmlDoc.Append("<tr><td><b>Calibration Date:</b></td><td>" & .calDate.ToLongDateString & " at " & .calDate.ToShortTimeString & "</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td><b>Calibration Due:</b></td><td>" & .expiry.ToLongDateString & "</td></tr>" & vbCrLf)
            htmlDoc.Append("<tr><td><b>Result:</b></td><td>" & GetCalibResultStr(.result) & "</td></tr>" & vbCrLf)
            htmlDoc.Append("</table>")

            htmlDoc.Append("<p>&nbsp;</p>")

            htmlDoc.Append("</body>" & vbCrLf)
            htmlDoc.Append("</html>" & vbCrLf)
        End With

        Return GasCode.GC_OK
    End Function

    ''' <summary>
    ''' PASS and Failed map to display text, and any other value prints as Unknown.
    ''' </summary>
    Private Shared Function GetCalibResultStr(calResult As GasCalibResult) As String
        Select Case calResult
            Case GasCalibResult.PASS : Return "PASS"
            Case GasCalibResult.Failed : Return "FAIL"
            Case Else : Return "Unknown"
        End Select
    End Function

    Private Shared Function GetModelTypeStr([field] As DEV_MODELTYPE) As String
        Select Case [field]
            Case DEV_MODELTYPE.FOURGAS : Return "Auto Gas"
            Case DEV_MODELTYPE.FIVEGAS : Return "Auto Gas (with NOx)"
            Case Else : Return "Undefined model"
        End Select
    End Function


    ''' <summary>
    ''' Asks the device whether a remote UI message is pending. The three bytes sent are a leading
    ''' 1, then the current RemoteUIMsg sequence number, low byte first, so sequence 300 goes out as
    ''' 1, 44, 1. A new message replaces RemoteUIMsg, so the next request carries its sequence
    ''' number.
    ''' </summary>
    Private Function ReqUIStatus() As GasCode
        Dim returnPkt As New CComStream.GASPACKET
        Dim capturedBytes(3) As Byte
        capturedBytes(0) = 1
        capturedBytes(1) = RemoteUIMsg.sequenceNo Mod 256
        capturedBytes(2) = RemoteUIMsg.sequenceNo >> 8

        Dim rc As GasCode

        'SendCommand method will soft-except instead of returning with Serial port local error code
        Do
            ' This repeats with no limit while SendCommand reports GC_COMMERR. Any other code,
            ' whether success or failure, ends the loop.
            rc = SendCommand(GasCommand.REMOTE_CMD_UI_STATUS, capturedBytes, 3, returnPkt)
        Loop Until rc <> GasCode.GC_COMMERR

        If rc <> GasCode.GC_OK Then
            Return rc
        End If

        'Valid response?
        If IsValidResponse(returnPkt) = False Then Return rc
        'Is there a remote UI msg?
        If returnPkt.DataLen <= 0 OrElse returnPkt.Data(0) <> 1 Then
            Return rc
        End If
        ' Reached only for a valid response whose first data byte is 1, and parsing starts after
        ' that marker. Invalid or empty responses return GC_OK and leave RemoteUIMsg unchanged.
        Dim UiMsg = RemoteUiMessage.Parse(returnPkt.Data, 1, returnPkt.DataLen)
        ' The pause and ReqGetInstruction run before RemoteUIMsg is replaced and before
        ' NewUiMessage is raised, so handlers run after the instruction request.
        Threading.Thread.Sleep(200)
        ReqGetInstruction()
        RemoteUIMsg = UiMsg
        ' Raise event
        RaiseEvent NewUiMessage(RemoteUIMsg)

        Return rc
    End Function

    ''' <summary>
    ''' The first byte from ToEntryBytes is overwritten with 1, and the whole array is sent. The
    ''' reply is checked for validity and length only, and every path returns the SendCommand code.
    ''' </summary>
    Public Function ReqUIEntry(prompt As RemoteUiMessage) As GasCode

        Dim returnPkt As New CComStream.GASPACKET
        Dim OutBytes() As Byte = prompt.ToEntryBytes()
        OutBytes(0) = 1

        Dim rc As GasCode

        'SendCommand method will soft - except instead of returning with Serial port local error code
        Do
            rc = SendCommand(GasCommand.REMOTE_CMD_UI_SETENTRY, OutBytes, OutBytes.Length, returnPkt)
        Loop Until rc <> GasCode.GC_COMMERR

        If rc <> GasCode.GC_OK Then
            Return rc
        End If

        'Valid response?
        If IsValidResponse(returnPkt) = False Then Return rc
        If returnPkt.DataLen <= 0 Then Return rc

        Return rc
    End Function


    ''' <summary>
    ''' When write is 1, this writes the five m/c coefficient pairs. Any other value reads them back
    ''' into GasBenchOffsetFormula. Under On Error Resume Next, a runtime error skips to the next
    ''' statement, so rc is still returned.
    ''' </summary>
    Public Function GasBenchOffsetFormulaData(write As Byte) As GasCode
        Dim rc As GasCode
        Dim tx As New CComStream.GASPACKET
        Dim bytes() As Byte
        Dim ms As New MemoryStream
        Dim writer As New BinaryWriter(ms)

        On Error Resume Next

        If write = 1 Then
            'Process inputs

            'data length
            writer.Write(CByte(1))

            ' The payload is the flag followed by m and then c for each index, 4 bytes apiece,
            ' which gives 1 + 5 * 8 = 41 bytes. GetBuffer can return a larger backing array, so
            ' the count is passed explicitly.
            For i = 0 To 4
                'write floats
                writer.Write(GasBenchOffsetFormula.m(i))
                writer.Write(GasBenchOffsetFormula.c(i))
            Next

            'Send packet to get data
            bytes = ms.GetBuffer()
            rc = SendCommand(GasCommand.GAS_BENCH_OFFSET_FORMULA, bytes, 1 + 5 * 8, tx)
        Else
            writer.Write(CByte(0))

            rc = SendCommand(GasCommand.GAS_BENCH_OFFSET_FORMULA, ms.GetBuffer, 1, tx)
            ' A reply shorter than 41 data bytes counts as a communication error, which keeps the
            ' fixed-offset reads below inside the data.
            If rc = GasCode.GC_OK AndAlso tx.DataLen < 1 + 5 * 8 Then rc = GasCode.GC_COMMERR
            If rc = GasCode.GC_OK Then
                'process response
                Dim idx As Integer
                For idx = 0 To 4
                    ' Data byte 0 is skipped. Pair idx starts at idx * 8 + 1, so idx 2 reads m at
                    ' offset 17 and c at offset 21.
                    GasBenchOffsetFormula.m(idx) = BitConverter.ToSingle(tx.Data, idx * 8 + 1)
                    GasBenchOffsetFormula.c(idx) = BitConverter.ToSingle(tx.Data, idx * 8 + 5)
                Next

                rc = GasCode.GC_OK
            End If
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Uses the same read/write scheme as GasBenchOffsetFormulaData, but for four Single settings.
    ''' A write sends 1 + 4 * 4 = 17 bytes.
    ''' </summary>
    Public Function GasBenchOtherSettingsData(write As Byte) As GasCode
        Dim rc As GasCode
        Dim tx As New CComStream.GASPACKET
        Dim bytes() As Byte
        Dim ms As New MemoryStream
        Dim writer As New BinaryWriter(ms)

        On Error Resume Next

        If write = 1 Then
            'Process inputs

            'data length
            writer.Write(CByte(1))
            writer.Write(GasBenchOtherSettings.o2VoltThresMin)
            writer.Write(GasBenchOtherSettings.o2VoltThresMax)
            writer.Write(GasBenchOtherSettings.fanAmbientTmpTrigger)
            writer.Write(GasBenchOtherSettings.fanAmbientTmpStop)

            'Send packet to get data
            bytes = ms.GetBuffer()
            rc = SendCommand(GasCommand.GAS_BENCH_OTHER_SETTINGS, bytes, 1 + 4 * 4, tx)
        Else
            writer.Write(CByte(0))

            'Send packet to get data
            bytes = ms.GetBuffer()
            rc = SendCommand(GasCommand.GAS_BENCH_OTHER_SETTINGS, bytes, 1, tx)
            ' Reads need at least 17 data bytes, and the four values sit at offsets 1, 5, 9 and
            ' 13.
            If rc = GasCode.GC_OK AndAlso tx.DataLen < 1 + 4 * 4 Then rc = GasCode.GC_COMMERR
            If rc = GasCode.GC_OK Then
                ' process response
                GasBenchOtherSettings.o2VoltThresMin = BitConverter.ToSingle(tx.Data, 1)
                GasBenchOtherSettings.o2VoltThresMax = BitConverter.ToSingle(tx.Data, 5)
                GasBenchOtherSettings.fanAmbientTmpTrigger = BitConverter.ToSingle(tx.Data, 9)
                GasBenchOtherSettings.fanAmbientTmpStop = BitConverter.ToSingle(tx.Data, 13)

                rc = GasCode.GC_OK
            End If
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Sends the flag byte 1 and then the source as one byte, retrying while the result is
    ''' GC_COMMERR. CByte raises an OverflowException for any source outside 0 to 255, and nothing
    ''' here catches it.
    ''' </summary>
    Public Function ChangeOilSource(source As Integer) As GasCode
        Dim rc As GasCode
        Dim emptyPack As New CComStream.GASPACKET
        Dim OutBytes() As Byte
        Dim ms As MemoryStream = New MemoryStream
        Dim writer As BinaryWriter = New BinaryWriter(ms)

        writer.Write(CByte(1))
        writer.Write(CByte(source))
        OutBytes = ms.GetBuffer()

        'SendCommand method will soft-except instead of returning Serial port local error code
        Do
            rc = SendCommand(GasCommand.REMOTE_CMD_CONF_TEMP_CHANNEL, OutBytes, 2, emptyPack)
        Loop Until rc <> GasCode.GC_COMMERR

        Return rc
    End Function

    ''' <summary>
    ''' These are the handler signatures for the class's events. NewUiMessageEventHandler matches
    ''' the RemoteUiMessage that ReqUIStatus raises.
    ''' </summary>
    Public Delegate Sub BootloaderEventEventHandler(status As GasEventType)
    Public Delegate Sub ConnectionLostEventHandler()
    Public Delegate Sub HCTestEventEventHandler(Status As GasEventType)
    Public Delegate Sub InstructionChangedEventHandler(Instruction As String)
    Public Delegate Sub LeakTestEventEventHandler(Status As GasEventType)
    Public Delegate Sub NewUiMessageEventHandler(remoteMsg As RemoteUiMessage)
    Public Delegate Sub PowerModeEventEventHandler(status As GASPOWERMODE)
    Public Delegate Sub PrintEventEventHandler(status As GasEventType)
    Public Delegate Sub PumpEventEventHandler(status As GasEventType)
    Public Delegate Sub ReconnectNeededEventHandler()
    Public Delegate Sub TestErrorChangeEventHandler(Errors As ULong)
    Public Delegate Sub TestEventEventHandler(Status As GasEventType)
    Public Delegate Sub TestResultEventEventHandler(passfail As GasEventType)
    Public Delegate Sub TestSeqChangeEventHandler(SeqNo As UShort)
    Public Delegate Sub WarmUpEventEventHandler(status As GasEventType)
    Public Delegate Sub ZeroTestEventEventHandler(Status As GasEventType)

End Class
