' Reads and writes device settings over the command link: hardware version, clock, WiFi and TCP/IP
' setup, calibration dates and periods, fast pass, smoke limits, lock state, pump, gas inlet and
' baud rate. Most Req methods start their payload with the byte 1, send an empty payload to ask
' for the current value, and repeat SendCommand while it returns WAITING_ANSWER. They parse the
' rest of a reply only when its first byte is 1. Several replies are also kept in class state such
' as GasBoardVersion, GasDeviceInfo, TCPIPConfig, SmokeConfig and AssignNewMAC. The properties
' wrap these methods: getters return a default value when the request fails, and setters either
' throw on FAILURE or retry a few times.
Imports System.IO
Imports AutoGasLib               ' must have AutoGasLib as reference
Imports VB = Microsoft.VisualBasic

Partial Public Class CGasMeter

    '----------------------------------------------------------------------------
    ' DEVICES - Current versions:
    '       - MAINBOARD
    '       - RPM BOARD
    Public Function ReqDeviceHardwareVersion() As GasCode
        ' Reads the board versions through ReqCommand. The reply layout is the ack byte, an EEPROM
        ' version byte, then the main board and RPM board versions as little-endian UInt16 values,
        ' six bytes in all.
        Dim ResponsePacket As CComStream.GASPACKET
        ResponsePacket = New CComStream.GASPACKET
        Dim savedversion As BoardVersion

        ' savedversion starts from the current GasBoardVersion before the parsed reply fields are
        ' written into it.
        savedversion = GasBoardVersion

        ' The GasCode from ReqCommand is returned as it is, so a reply whose first byte is not 1
        ' still gives SUCCESS, just without any parsing.
        Dim returncode As GasCode = ReqCommand(GasCommand.REQ_DEVICE_HW_VERSION, ResponsePacket)

        If returncode = GasCode.SUCCESS Then
            If ResponsePacket.DataLen > 0 Then
                If ResponsePacket.Data(0) = 1 Then ' this means success on device
                    Dim br As BinaryReader
                    ' The reader covers the whole Data array from offset 0, so the ack byte has to
                    ' be skipped before the version fields.
                    Dim ms As New MemoryStream(ResponsePacket.Data, False)
                    br = New BinaryReader(ms)

                    br.ReadByte()  ' NACK
                    savedversion.eepromVersion = br.ReadByte()
                    savedversion.mainBoard = br.ReadUInt16()
                    savedversion.rpmBoard = br.ReadUInt16()
                End If
            End If
        End If

        Return returncode

    End Function
    ''' <summary>
    ''' Stores the new versions in GasBoardVersion before sending, so the class state changes even
    ''' when the device rejects the request or never answers.
    ''' </summary>
    Public Function SetDeviceHardwareVersion(board As BoardVersion) As GasCode

        Dim packetResponse As New CComStream.GASPACKET
        Dim returncode As GasCode

        GasBoardVersion.eepromVersion = board.eepromVersion
        GasBoardVersion.mainBoard = board.mainBoard
        GasBoardVersion.rpmBoard = board.rpmBoard

        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)

        ' Compose outgoing packets data buffer     
        ' DataBuffer
        bw.Write(CByte(1))        ' ACK
        ' The payload is the ack byte 1 followed by mainBoard and rpmBoard, written in their
        ' declared types in little-endian order. eepromVersion is stored locally but not sent.
        bw.Write(board.mainBoard)
        bw.Write(board.rpmBoard)

        ' GetBuffer returns the stream's whole internal array, which can be longer than what was
        ' written, so the length to send is taken from Position.
        Dim DataBuffer() As Byte = ms.GetBuffer()
        Dim BufferLen As Integer = ms.Position

        ' Uses the same command code as the read, and the non-empty payload is what makes it a
        ' write. The loop runs for as long as SendCommand reports WAITING_ANSWER, with no limit on
        ' the count.
        Do
            returncode = SendCommand(GasCommand.REQ_DEVICE_HW_VERSION, DataBuffer, BufferLen, packetResponse)
        Loop While returncode = GasCode.WAITING_ANSWER

        Return returncode

    End Function
    ''' <summary>
    ''' Asks the device for its clock. The reply needs at least seven bytes: the ack, then the year
    ''' offset from 2000, month, day, hour, minute and second, one byte each.
    ''' </summary>
    Public Function ReqInfoDateTime() As Date

        Dim ResponsePacket As New CComStream.GASPACKET

        Dim returncode As GasCode = ReqCommand(GasCommand.REMOTE_CMD_INFO_DATETIME, ResponsePacket)

        If returncode = GasCode.SUCCESS Then
            ' The length is checked before any indexing, so a short or unacknowledged reply never
            ' touches the array.
            If ResponsePacket.DataLen >= 7 AndAlso ResponsePacket.Data(0) = 1 Then
                Dim AdStrYear As Integer = ResponsePacket.Data(1)
                Dim AdStrMonth As Integer = ResponsePacket.Data(2)
                Dim AdStrDay As Integer = ResponsePacket.Data(3)
                Dim AdStrHour As Integer = ResponsePacket.Data(4)
                Dim AdStrMinute As Integer = ResponsePacket.Data(5)
                Dim AdStrSecond As Integer = ResponsePacket.Data(6)
                ' A year byte of 24 gives 2024, so only years 2000 to 2255 can be expressed.
                AdStrYear += 2000
                Dim cdDateTime As Date
                ' A reply with an impossible field, such as month 13, makes the Date constructor
                ' throw. The method then returns Nothing, which for Date is the default value, and
                ' GasDeviceInfo is left unchanged.
                Try
                    cdDateTime = New Date(AdStrYear, AdStrMonth, AdStrDay, AdStrHour, AdStrMinute, AdStrSecond)
                Catch ex As Exception
                    Return Nothing
                End Try
                ' Only a date that builds correctly is cached in GasDeviceInfo.currDateTime.
                GasDeviceInfo.currDateTime = cdDateTime
                Return cdDateTime
            End If
        End If

        ' A transport failure or a missing ack also gives the default Date, so callers cannot tell
        ' it apart from a parse error.
        Return Nothing

    End Function

    ''' <summary>
    ''' Reads the WiFi settings of the gas unit or, when isGas is False, of the other unit, and
    ''' writes them first when IsWrite is True. On success the reply is parsed back into
    ''' wifisettings and AssignNewMAC.
    ''' </summary>
    Public Function ReqGAWiFiSettings(ByVal wifisettings As WiFiConfig, ByVal isGas As Boolean, Optional ByVal IsWrite As Boolean = False) As GasCode
        Dim arbytPacket(107) As Byte
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim retCode As GasCode
        Dim DataBuffer() As Byte
        Dim tempData() As Byte
        Dim tempByteValue As Byte
        Dim theMacAddMode As String
        Dim theWiFiMode As String
        Dim theMacOn As String

        ' Under On Error Resume Next a failing statement is skipped and execution carries on with
        ' the next one.
        On Error Resume Next
        ' ReDim to -1 gives a zero-length array, so a read sends an empty payload.
        ReDim DataBuffer(-1)
        If IsWrite Then
            Dim ms As New MemoryStream
            Dim bw As New BinaryWriter(ms)

            ' Compose outgoing packets data buffer     

            bw.Write(CByte(1))         'byte 0
            With wifisettings
                If AssignNewMAC Then
                    ' The mode and the AssignNewMAC flag are packed into one byte as two hex
                    ' digits. Mode 1 gives Hex "1", which read as a number plus 10 is 11, and
                    ' Convert.ToByte("11", 16) sends 0x11. Without a new MAC the string stays
                    ' "01", sent as 0x01. This works because the hex digit of the mode also reads
                    ' as a decimal number, which holds for modes 0 through 9.
                    theMacAddMode = (CLng(Hex(CByte(.mode))) + 10).ToString("00")
                Else
                    theMacAddMode = (CLng(Hex(CByte(.mode))) Or 0).ToString("00")
                End If

                ' Convert.ToByte with base 16 turns the two-digit string back into a single byte.
                bw.Write(Convert.ToByte(theMacAddMode, 16))
                bw.Write(CByte(.auth))
                ' SSID and password are encoded with code page 1252, and each ends with a zero
                ' byte, so neither may contain a zero character.
                tempData = System.Text.Encoding.GetEncoding(1252).GetBytes(.ssid)
                bw.Write(tempData, 0, tempData.Length)
                bw.Write(CByte(0))
                tempData = System.Text.Encoding.GetEncoding(1252).GetBytes(.wifipassword)
                bw.Write(tempData, 0, tempData.Length)
                bw.Write(CByte(0))
                bw.Write(CByte(.wifichannel))
            End With
            ' Copies only the bytes written, ms.Position of them, out of the stream's internal
            ' buffer.
            ReDim DataBuffer(ms.Position - 1)

            tempData = ms.GetBuffer()
            Array.Copy(tempData, DataBuffer, DataBuffer.Length)
            bw.Close()
            ms.Close()

        End If

        ' The gas unit and the other unit use separate command codes, and SendCommand is repeated
        ' while it answers WAITING_ANSWER.
        Do
            If isGas Then
                retCode = SendCommand(GasCommand.REMOTE_CMD_WIFI_SETTING_GA, DataBuffer, DataBuffer.Length, ResponsePacket)
            Else
                ' oxy
                retCode = SendCommand(GasCommand.REMOTE_CMD_WIFI_SETTING_SM, DataBuffer, DataBuffer.Length, ResponsePacket)
            End If
        Loop While retCode = GasCode.WAITING_ANSWER

        ' Starts from FAILURE so that a reply that is too short or lacks the ack byte 1 reports
        ' failure even though the transport succeeded.
        If retCode = GasCode.SUCCESS Then
            retCode = GasCode.FAILURE
            ' The shortest full reply is 6 bytes: ack, mode, auth, two empty strings, channel.
            If ResponsePacket.DataLen >= 6 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    Dim br As BinaryReader
                    Dim ms As New MemoryStream(ResponsePacket.Data)
                    br = New BinaryReader(ms)

                    br.ReadByte() ' this byte is NACK
                    With wifisettings
                        ' Reverses the packing used on write. The byte 0x11 becomes Hex "11",
                        ' which converts to the Byte 11 and formats as "11". Its right digit 1
                        ' becomes the mode, and its left digit, not zero here, sets AssignNewMAC
                        ' to True. For 0x01, Hex gives "1", which formats as "01", so the mode is
                        ' 1 and AssignNewMAC is False.
                        tempByteValue = Hex(br.ReadByte())
                        theWiFiMode = CStr(tempByteValue.ToString("00"))
                        theMacOn = theWiFiMode.Substring(1, 1)
                        Dim mactypeo As String = theWiFiMode.Substring(0, 1)
                        .mode = CByte(theMacOn)
                        If CStr(mactypeo) = "0" Then
                            AssignNewMAC = False
                        Else
                            AssignNewMAC = True
                        End If

                        .auth = br.ReadByte()
                        ' The fields are read in the order they are written: ssid, then password,
                        ' then channel.
                        .ssid = bytesToString(br)
                        .wifipassword = bytesToString(br)
                        .wifichannel = br.ReadByte()
                    End With

                    ' SUCCESS is set only after every field has been read.
                    retCode = GasCode.SUCCESS
                End If
            End If
        End If

        Return retCode

    End Function
    ''' <summary>
    ''' Reads the IP address, mask, gateway and port, and writes them first when IsWrite is True.
    ''' The gas unit uses the order address, mask, gateway, while the other unit uses address,
    ''' gateway, mask, both on write and on read.
    ''' </summary>
    Public Function ReqGATCPIPSettings(ByVal tcpipsettings As TCPIPConfig, ByVal isGas As Boolean, Optional ByVal IsWrite As Boolean = False) As GasCode
        Dim arbytPacket(107) As Byte
        Dim tempdata() As Byte
        Dim retCode As GasCode
        Dim tempByteValue As Integer
        Dim IpString() As String
        Dim ipnr As Integer
        Dim tempUShortValue As UInt16

        Dim ResponsePacket As New CComStream.GASPACKET

        Dim DataBuffer() As Byte

        On Error Resume Next
        ReDim DataBuffer(-1)
        If IsWrite Then
            ' An address or port that does not parse fails the call before anything is sent.
            On Error GoTo InvalidSetting
            Dim ms As New MemoryStream
            Dim bw As New BinaryWriter(ms)

            ' Compose outgoing packets data buffer     

            bw.Write(CByte(1))         'byte 0
            If isGas = True Then
                With tcpipsettings
                    IpString = .ip.Split(".")
                    For ipnr = 0 To 3
                        ' The implicit String to Integer conversion accepts surrounding spaces but
                        ' not text such as "x", which also jumps to InvalidSetting.
                        tempByteValue = IpString(ipnr)
                        bw.Write(CByte(tempByteValue))
                    Next
                    IpString = .ipmask.Split(".")
                    For ipnr = 0 To 3
                        tempByteValue = IpString(ipnr)
                        bw.Write(CByte(tempByteValue))
                    Next
                    IpString = .gw.Split(".")
                    For ipnr = 0 To 3
                        tempByteValue = IpString(ipnr)
                        bw.Write(CByte(tempByteValue))
                    Next
                    ' The port is the fixed one the program connects on, a UInt16 as in the reply.
                    If isGas Then
                        ' Within this branch isGas is True, so 3017 is the port written, and the
                        ' port in tcpipsettings is not sent for the gas unit.
                        bw.Write(CUShort(3017))
                    Else
                        bw.Write(CUShort(3016))
                    End If

                End With
            Else
                With tcpipsettings
                    ' The other unit writes the gateway before the mask, the reverse of the gas
                    ' layout, and sends the caller's port.
                    IpString = .ip.Split(".")
                    For ipnr = 0 To 3
                        tempByteValue = IpString(ipnr)
                        bw.Write(CByte(tempByteValue))
                    Next
                    IpString = .gw.Split(".")
                    For ipnr = 0 To 3
                        tempByteValue = IpString(ipnr)
                        bw.Write(CByte(tempByteValue))
                    Next
                    IpString = .ipmask.Split(".")
                    For ipnr = 0 To 3
                        tempByteValue = IpString(ipnr)
                        bw.Write(CByte(tempByteValue))
                    Next
                    ' Convert.ToUInt16 parses the port string. Text such as "abc", or a value
                    ' above 65535, raises an error that goes to InvalidSetting.
                    bw.Write(Convert.ToUInt16(.port))
                End With
            End If
            ' Only the written bytes are kept: 1 + 12 + 2 = 15 for either unit.
            ReDim DataBuffer(ms.Position - 1)

            tempdata = ms.GetBuffer()
            Array.Copy(tempdata, DataBuffer, DataBuffer.Length)
            bw.Close()
            ms.Close()
            ' Restores resume-next handling so that errors during the send and the reply parsing
            ' no longer jump to InvalidSetting.
            On Error Resume Next

        End If

        Do
            If isGas Then
                retCode = SendCommand(GasCommand.REMOTE_CMD_WIFI_TCPIP_GA, DataBuffer, DataBuffer.Length, ResponsePacket)
            Else
                ' oxy
                retCode = SendCommand(GasCommand.REMOTE_CMD_WIFI_TCPIP_SM, DataBuffer, DataBuffer.Length, ResponsePacket)
            End If
        Loop While retCode = GasCode.WAITING_ANSWER

        If retCode = GasCode.SUCCESS Then
            retCode = GasCode.FAILURE
            ' A full reply is 15 bytes: the ack, twelve address bytes and a UInt16 port.
            If ResponsePacket.DataLen >= 15 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    Dim br As BinaryReader
                    Dim ms As New MemoryStream(ResponsePacket.Data)
                    br = New BinaryReader(ms)

                    br.ReadByte() ' this byte is NACK
                    If isGas = True Then
                        ' The parsed values go into the class's TCPIPConfig, read in the same
                        ' field order that the gas write uses.
                        With TCPIPConfig
                            .ip = Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte)
                            .ipmask = Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte)
                            .gw = Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte)
                            ' The port comes last as a little-endian UInt16: the bytes 201 and 11
                            ' give 201 + 11 × 256 = 3017.
                            tempUShortValue = br.ReadUInt16()
                            .port = tempUShortValue.ToString
                        End With
                    Else
                        ' For the other unit the reply also puts the gateway before the mask.
                        With TCPIPConfig
                            .ip = Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte)
                            .gw = Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte)
                            .ipmask = Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte) + "." + Convert.ToString(br.ReadByte)
                            tempUShortValue = br.ReadUInt16()
                            .port = tempUShortValue.ToString
                        End With
                    End If

                    ' The caller's tcpipsettings receives the parsed values only on a read. After
                    ' a write, the reply updates only TCPIPConfig.
                    If IsWrite = False Then
                        With TCPIPConfig
                            tcpipsettings.ip = .ip
                            tcpipsettings.ipmask = .ipmask
                            tcpipsettings.gw = .gw
                            tcpipsettings.port = .port
                        End With
                    End If

                    retCode = GasCode.SUCCESS
                End If
                ' certain readers need two chacters inthe answer packet and security risk for now
            ElseIf ResponsePacket.DataLen > 0 Then
                If ResponsePacket.Data(0) = 1 Then ' This is Gas G So all Fine Gas G only need on byte as ACK
                    retCode = GasCode.SUCCESS
                End If
            End If
        End If

        Return retCode

InvalidSetting:
        Return GasCode.FAILURE

    End Function

    ''' <summary>
    ''' Sends the restart command with no payload, because the length passed is 0 even though arbyt
    ''' holds one byte. BusyFlag stays True for the whole exchange and is cleared before returning.
    ''' </summary>
    Public Function ReqRestartGAWiFiModule(ByVal isGas As Boolean) As GasCode
        Dim returncode As GasCode
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim arbyt() As Byte

        ReDim arbyt(0)
        On Error Resume Next
        BusyFlag = True
        Do
            If isGas Then
                returncode = SendCommand(GasCommand.REMOTE_CMD_WIFI_RESTART_GA, arbyt, 0, ResponsePacket)
            Else
                returncode = SendCommand(GasCommand.REMOTE_CMD_WIFI_RESTART_SM, arbyt, 0, ResponsePacket)
            End If
        Loop While returncode = GasCode.WAITING_ANSWER

        If returncode = GasCode.SUCCESS Then
            If IsValidResponse(ResponsePacket) Then
                Dim traba As Integer = ResponsePacket.DataLen

            End If
        End If
        BusyFlag = False
        ' The result is the code from SendCommand, and the reply contents do not change it.
        Return returncode
    End Function
    ''' <summary>
    ''' Works the same way as the restart request but uses the default-settings commands. The
    ''' returned code comes from SendCommand alone.
    ''' </summary>
    Public Function ReqResetWiFiSettings(ByVal isGas As Boolean) As GasCode
        Dim returncode As GasCode
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim arbyt() As Byte

        ReDim arbyt(0)
        On Error Resume Next
        BusyFlag = True
        Do
            If isGas Then
                returncode = SendCommand(GasCommand.REMOTE_CMD_WIFI_DEFAULT_GA, arbyt, 0, ResponsePacket)
            Else
                returncode = SendCommand(GasCommand.REMOTE_CMD_WIFI_DEFAULT_SM, arbyt, 0, ResponsePacket)
            End If
        Loop While returncode = GasCode.WAITING_ANSWER

        If returncode = GasCode.SUCCESS Then
            Dim res As Boolean = IsValidResponse(ResponsePacket)
        End If
        BusyFlag = False

        Return returncode
    End Function

    ''' <summary>
    ''' Reads the weekly check through ReqSetWeeklyCheck in read mode. On any other result the
    ''' getter falls through and returns the default Date.
    ''' </summary>
    Public Overloads ReadOnly Property SmokeCalibrationDateWeekly() As Date
        Get
            Dim checkp As New WeeklyCheck
            If ReqSetWeeklyCheck(checkp, False) = GasCode.SUCCESS Then
                Return checkp.checkDate
            End If
        End Get
    End Property
    ''' <summary>
    ''' The getter ignores the result code: cdDate keeps its default value on failure, or becomes
    ''' Now when the device sends a date that cannot be built. The setter throws only on FAILURE, so
    ''' other non-success codes pass without an error.
    ''' </summary>
    Public Overloads Property SmokeCalibrationDate() As Date
        Get
            Dim cdDate As Date
            ReqSetCalibDate(MeterType.SM, cdDate, False)
            Return cdDate
        End Get
        Set(ByVal NewCalibDate As Date)
            Dim retCode As GasCode
            retCode = ReqSetCalibDate(MeterType.SM, NewCalibDate, True)
            If retCode = GasCode.FAILURE Then
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same as SmokeCalibrationDate but for the GT meter type.
    ''' </summary>
    Public Overloads Property GasCalibrationDate() As Date
        Get
            Dim cdDate As Date
            ReqSetCalibDate(MeterType.GT, cdDate, False)
            Return cdDate
        End Get
        Set(ByVal NewCalibDate As Date)
            Dim retCode As GasCode
            retCode = ReqSetCalibDate(MeterType.GT, NewCalibDate, True)
            If retCode = GasCode.FAILURE Then
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter returns False when the request fails or when the reply holds only the ack byte.
    ''' </summary>
    Public Overloads Property ReqFastPass() As Boolean
        Get
            Dim state As Boolean
            ReqSetFastPass(state, False)
            Return state
        End Get
        Set(Value As Boolean)
            Dim retCode As GasCode
            retCode = ReqSetFastPass(Value, True)
            If retCode = GasCode.FAILURE Then
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The getter returns UNKNOWN when the read fails, because ReqSetLockUnit resets the value
    ''' before it parses the reply.
    ''' </summary>
    Public Overloads Property ActivationState() As UNIT_ACIVATION_STATE
        Get
            Dim actState As UNIT_ACIVATION_STATE
            actState = UNIT_ACIVATION_STATE.UNKNOWN
            ReqSetLockUnit(actState, False)
            Return actState
        End Get
        Set(ByVal newactState As UNIT_ACIVATION_STATE)
            Dim retCode As GasCode
            retCode = ReqSetLockUnit(newactState, True)
            If retCode = GasCode.FAILURE Then
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter retries only while the result is FAILURE. With tries at 3, the loop calls
    ''' ReqSetPump at most four times, one first try and three retries, and any other result ends
    ''' it. Nothing is reported if every attempt fails.
    ''' </summary>
    Public Overloads Property Pump() As Boolean
        Get
            Dim state As Boolean = False
            ReqSetPump(state, False)
            Return state
        End Get
        Set(ByVal Value As Boolean)
            Dim tries As Integer = 3
            Do While ReqSetPump(Value, True) = GasCode.FAILURE AndAlso tries > 0
                tries -= 1
            Loop
        End Set
    End Property
    ''' <summary>
    ''' The getter returns FF when the read fails. The setter retries like Pump does, with up to
    ''' four calls.
    ''' </summary>
    Public Overloads Property GasInlet() As GasInletType
        Get
            Dim ga As GasInletType = GasInletType.FF
            ReqSetGasInlet(ga, False)
            Return ga
        End Get
        Set(ByVal Value As GasInletType)
            Dim tries As Integer = 3
            Do While ReqSetGasInlet(Value, True) = GasCode.FAILURE AndAlso tries > 0
                tries -= 1
            Loop
        End Set
    End Property
    Public Overloads Property FuelType() As GTFuelType
        Get
            ' OTHER is returned when the request fails. It cannot be told apart from a real
            ' OTHER reading.
            Dim ft As GTFuelType = GTFuelType.OTHER
            ReqSetFuelType(ft, False)
            Return ft
        End Get
        Set(ByVal Value As GTFuelType)
            ' Up to four calls, retried only while the result is FAILURE.
            Dim tries As Integer = 3
            Do While ReqSetFuelType(Value, True) = GasCode.FAILURE AndAlso tries > 0
                tries -= 1
            Loop
        End Set
    End Property
    ''' <summary>
    ''' The getter retries while the result is not SUCCESS, up to 11 calls as pas runs from 0
    ''' through 10, and returns val whatever the outcome. The setter throws a plain Exception, not
    ''' ArgumentException, on FAILURE.
    ''' </summary>
    Public Overloads Property SmokeWeeklyCheckFilter() As Opacity
        Get
            Dim val As New Opacity
            Dim retCode As GasCode
            retCode = GasCode.FAILURE
            Dim pas As Integer = 0
            While retCode <> GasCode.SUCCESS AndAlso pas <= 10
                retCode = ReqSetCalibWeeklyFilter(val.val, False)
                pas += 1
            End While
            Return val
        End Get
        Set(ByVal Value As Opacity)
            Dim retCode As GasCode
            retCode = ReqSetCalibWeeklyFilter(Value.val, True)
            If retCode = GasCode.FAILURE Then
                Throw New Exception("Connection failure. Could not process request.")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter returns 0 if the read fails, and the setter throws on FAILURE.
    ''' </summary>
    Public Overloads Property SmokeCalibrationPeriod() As Byte
        Get
            Dim cdPeriod As Byte = 0

            ReqSetCalibPeriod(MeterType.SM, cdPeriod, False)
            Return cdPeriod
        End Get
        Set(ByVal NewCalibPeriod As Byte)
            Dim retCode As GasCode

            retCode = ReqSetCalibPeriod(MeterType.SM, NewCalibPeriod, True)
            If retCode = GasCode.FAILURE Then
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
        End Set
    End Property
    ''' <summary>
    ''' GT counterpart of SmokeCalibrationPeriod, with the same defaults and error handling.
    ''' </summary>
    Public Overloads Property GasCalibrationPeriod() As Byte
        Get
            Dim cdPeriod As Byte = 0

            ReqSetCalibPeriod(MeterType.GT, cdPeriod, False)
            Return cdPeriod
        End Get
        Set(ByVal NewCalibPeriod As Byte)
            Dim retCode As GasCode

            retCode = ReqSetCalibPeriod(MeterType.GT, NewCalibPeriod, True)
            If retCode = GasCode.FAILURE Then
                Throw New ArgumentException("Connection Failure. Could not process request.")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Reads or writes the smoke fast pass flag. A write sends 1, then 1 or 0, and a read sends
    ''' nothing. value is updated from a reply of two or more bytes, while a one-byte reply carrying
    ''' the ack counts as success without a value.
    ''' </summary>
    Public Function ReqSetFastPass(ByRef value As Boolean, IsWrite As Boolean) As GasCode

        Dim returncode As GasCode
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim DataBuffer() As Byte

        On Error Resume Next
        ReDim DataBuffer(-1)
        If IsWrite Then
            ' ReDim(1) gives two elements: the ack and the flag.
            ReDim DataBuffer(1)
            DataBuffer(0) = CByte(1)
            If value Then
                DataBuffer(1) = CByte(1)
            Else
                DataBuffer(1) = CByte(0)
            End If
        End If
        Do
            returncode = SendCommand(GasCommand.REMOTE_CMD_SET_SMOKE_FASTPASS, DataBuffer, DataBuffer.Length, ResponsePacket)
        Loop While returncode = GasCode.WAITING_ANSWER

        If returncode = GasCode.SUCCESS Then
            returncode = GasCode.FAILURE
            If ResponsePacket.DataLen >= 2 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    If ResponsePacket.Data(1) = 1 Then
                        value = True
                    Else
                        value = False
                    End If
                    returncode = GasCode.SUCCESS
                End If
            ElseIf ResponsePacket.DataLen > 0 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    returncode = GasCode.SUCCESS
                End If
            End If
        End If

        Return returncode

    End Function

    ''' <summary>
    ''' Reads or writes the smoke limits. The reply layout is the ack, unit, fast test flag and
    ''' temperature limit, one byte each, followed by seven Single limits, so a full reply is 1 + 1
    ''' + 1 + 1 + 7 × 4 = 32 bytes.
    ''' </summary>
    Public Function ReqSmokeConfig(ByVal value As GTSmokeConfig, Optional ByVal IsWrite As Boolean = False) As GasCode
        Dim returncode As GasCode
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim DataBuffer() As Byte

        On Error Resume Next
        ReDim DataBuffer(-1)
        If IsWrite Then
            Dim ms As New MemoryStream
            Dim bw As New BinaryWriter(ms)

            bw.Write(CByte(1)) 'ACK

            With value
                bw.Write(CByte(.unit))
                If .fastTest Then
                    bw.Write(CByte(1))
                Else
                    bw.Write(CByte(0))
                End If
                bw.Write(.temperatureLimit)
                bw.Write(.limitNonTurbo.Value)
                bw.Write(.limitTurbo.Value)
                bw.Write(.limitFastPass.Value)
                bw.Write(.limitRPC1.Value)
                bw.Write(.limitRPC2.Value)
                bw.Write(.limitRPC3.Value)
                bw.Write(.limitRPC4.Value)
            End With

            ' Keeps only the ms.Position bytes that were written, dropping the rest of the
            ' stream's internal buffer.
            ReDim DataBuffer(ms.Position - 1)
            Dim temp() As Byte = ms.GetBuffer()
            Array.Copy(temp, DataBuffer, DataBuffer.Length)

            bw.Close()
            ms.Close()
        End If
        Do
            returncode = SendCommand(GasCommand.REMOTE_CMD_SET_SMOKE_LIMITS, DataBuffer, DataBuffer.Length, ResponsePacket)
        Loop While returncode = GasCode.WAITING_ANSWER

        If returncode = GasCode.SUCCESS Then
            returncode = GasCode.FAILURE
            If ResponsePacket.DataLen >= 32 Then
                If ResponsePacket.Data(0) = 1 Then
                    Dim ms As New MemoryStream(ResponsePacket.Data)
                    Dim br As New BinaryReader(ms)

                    br.ReadByte() 'ACK

                    ' The parsed reply is kept in the class's SmokeConfig, after a write as well
                    ' as after a read.
                    With SmokeConfig
                        .unit = CType(br.ReadByte(), SmokeUnit)
                        .fastTest = (br.ReadByte() = 1)
                        .temperatureLimit = br.ReadByte()
                        .limitNonTurbo.Value = br.ReadSingle()
                        .limitTurbo.Value = br.ReadSingle()
                        .limitFastPass.Value = br.ReadSingle()
                        .limitRPC1.Value = br.ReadSingle()
                        .limitRPC2.Value = br.ReadSingle()
                        .limitRPC3.Value = br.ReadSingle()
                        .limitRPC4.Value = br.ReadSingle()
                    End With

                    ' On a read the values are copied into the caller's value, with each limit
                    ' copied through CopyTo.
                    If Not IsWrite Then
                        With SmokeConfig
                            value.unit = .unit
                            value.fastTest = .fastTest
                            value.temperatureLimit = .temperatureLimit
                            .limitNonTurbo.CopyTo(value.limitNonTurbo)
                            .limitTurbo.CopyTo(value.limitTurbo)
                            .limitFastPass.CopyTo(value.limitFastPass)
                            .limitRPC1.CopyTo(value.limitRPC1)
                            .limitRPC2.CopyTo(value.limitRPC2)
                            .limitRPC3.CopyTo(value.limitRPC3)
                            .limitRPC4.CopyTo(value.limitRPC4)
                        End With
                    End If

                    returncode = GasCode.SUCCESS
                End If
            ElseIf ResponsePacket.DataLen > 0 Then
                If ResponsePacket.Data(0) = 1 Then
                    returncode = GasCode.SUCCESS
                End If
            End If
        End If

        Return returncode

    End Function

    ''' <summary>
    ''' Writes or reads the calibration date of the GT or SM meter. A write sends ten bytes: the
    ''' ack, the device, the year as two little-endian bytes, month, day, hour, minute, second, and
    ''' the XOR of the nine bytes before it. A read sends only the ack and the device.
    ''' </summary>
    Public Function ReqSetCalibDate(ByVal device As MeterType, ByRef CalibDate As Date, ByVal IsWriteNewDate As Boolean) As GasCode
        Dim retCode As GasCode
        Dim tempi As Integer
        Dim tempByteValue As Integer
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim DataBuffer() As Byte
        Dim tpy As Integer
        Dim tpm As Integer
        Dim tpd As Integer
        Dim tph As Integer
        Dim tpmm As Integer
        Dim tps As Integer
        Dim tbbf As Byte
        Dim tbbc As Byte
        Dim ms As MemoryStream

        ' Unlike most methods here this one has no On Error statement, so a runtime error raised
        ' in it reaches the caller.
        ReDim DataBuffer(-1)
        If IsWriteNewDate Then
            ReDim DataBuffer(9)
            ' Set packet format

            DataBuffer(0) = CByte(1)
            DataBuffer(1) = CByte(device)      ' GT or SM device

            ' The year 2023 splits into 2023 And &HFF = 231 for the low byte and 2023 >> 8 = 7 for
            ' the high byte.
            tempByteValue = CalibDate.Year() And &HFF
            DataBuffer(2) = CByte(tempByteValue)   ' calibration date
            tempByteValue = (CalibDate.Year() >> 8) And &HFF
            DataBuffer(3) = CByte(tempByteValue)
            DataBuffer(4) = CByte(CalibDate.Month)
            DataBuffer(5) = CByte(CalibDate.Day)
            DataBuffer(6) = CByte(CalibDate.Hour)
            DataBuffer(7) = CByte(CalibDate.Minute)
            DataBuffer(8) = CByte(CalibDate.Second)

            tbbf = 0
            For tempi = 0 To 8
                tbbf = DataBuffer(tempi) Xor tbbf
            Next
            DataBuffer(9) = tbbf


        Else
            ReDim DataBuffer(1)
            ' Set packet format

            DataBuffer(0) = CByte(1)
            ' For a read, the device code alone selects which meter's date is returned.
            DataBuffer(1) = device
        End If
        Do
            retCode = SendCommand(GasCommand.REMOTE_CMD_SET_CALIB_DATE, DataBuffer, DataBuffer.Length, ResponsePacket)
        Loop While retCode = GasCode.WAITING_ANSWER

        If retCode = GasCode.SUCCESS Then
            retCode = GasCode.FAILURE
            ' A full reply follows the write layout: ten bytes ending in the checksum.
            If ResponsePacket.DataLen >= 10 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    ms = New MemoryStream(ResponsePacket.Data, False)
                    Dim br As New BinaryReader(ms)

                    br.ReadByte() ' it's the good response extract acknoledge
                    br.ReadByte() ' it's device type descriptor
                    tpy = br.ReadUInt16()
                    tpm = br.ReadByte()
                    tpd = br.ReadByte()
                    tph = br.ReadByte()
                    tpmm = br.ReadByte()
                    tps = br.ReadByte()

                    ' The checksum byte is read last, and the reader and stream are closed before
                    ' the XOR is checked.
                    tbbc = br.ReadByte()
                    br.Close()
                    ms.Close()

                    tbbf = 0
                    ' Recomputes the XOR over every byte of DataLen except the last. For a
                    ' ten-byte reply that means bytes 0 to 8, compared with the byte read at
                    ' offset 9. A mismatch leaves retCode at FAILURE and CalibDate unchanged.
                    For tempi = 0 To ResponsePacket.DataLen - 2
                        tbbf = ResponsePacket.Data(tempi) Xor tbbf
                    Next
                    If tbbf = tbbc Then
                        ' A month or day of 0 is raised to 1 so that an unset date still builds.
                        ' Any other impossible value makes the date fall back to Now, and the
                        ' method still returns SUCCESS.
                        If tpm = 0 Then
                            tpm = 1
                        End If
                        If tpd = 0 Then
                            tpd = 1
                        End If
                        Try
                            CalibDate = New Date(tpy, tpm, tpd, tph, tpmm, tps)
                        Catch ex As Exception
                            CalibDate = Now
                        End Try
                        retCode = GasCode.SUCCESS
                    End If
                End If
            ElseIf ResponsePacket.DataLen > 0 Then
                ' A short reply holding only the ack counts as success and leaves CalibDate as the
                ' caller passed it.
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    retCode = GasCode.SUCCESS
                End If
            End If
        End If
        Return retCode
    End Function
    ''' <summary>
    ''' Function to lock local instruments
    ''' </summary>
    ''' <param name="actState">actState is 0 if unit function is not locked, 1 if unit functions is locked 2 means settings unknown</param>
    ''' <param name="IsWriteNew">true if you want to set value, falso if you are reading a value</param>
    Public Function ReqSetLockUnit(ByRef actState As UNIT_ACIVATION_STATE, ByVal IsWriteNew As Boolean) As GasCode
        Dim retCode As GasCode
        Dim DataBuffer() As Byte
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim widevalue As Byte

        On Error Resume Next
        ReDim DataBuffer(-1)
        If IsWriteNew Then
            ' The enum value is narrowed to a Byte and sent as the second payload byte, after the
            ' ack.
            widevalue = actState
            ReDim DataBuffer(1)
            DataBuffer(0) = CByte(1)
            DataBuffer(1) = widevalue

        End If

        Do
            retCode = SendCommand(GasCommand.REMOTE_CMD_SET_LOCK_UNIT, DataBuffer, DataBuffer.Length, ResponsePacket)
        Loop While retCode = GasCode.WAITING_ANSWER
        ' On a read, actState is set to UNKNOWN before the reply is checked, so any failure
        ' reports UNKNOWN. A write leaves the caller's value alone.
        If IsWriteNew = False Then
            actState = UNIT_ACIVATION_STATE.UNKNOWN
        End If
        If retCode = GasCode.SUCCESS Then
            retCode = GasCode.FAILURE
            ' A reply of two or more bytes carries the state in byte 1.
            If ResponsePacket.DataLen >= 2 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    widevalue = ResponsePacket.Data(1)
                    If IsWriteNew = False Then
                        actState = widevalue
                    End If
                    retCode = GasCode.SUCCESS
                End If
            ElseIf ResponsePacket.DataLen > 0 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    retCode = GasCode.SUCCESS
                End If
            End If
        End If

        Return retCode
    End Function

    ''' <summary>
    ''' Follows the same pattern as ReqSetLockUnit. A write sends the ack, then 1 or 0. A read
    ''' resets pumpstate to False, then sets it True for any nonzero second reply byte.
    ''' </summary>
    Public Function ReqSetPump(ByRef pumpstate As Boolean, ByVal IsWriteNew As Boolean) As GasCode
        Dim retCode As GasCode
        Dim DataBuffer() As Byte
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim widevalue As Byte

        On Error Resume Next
        ReDim DataBuffer(-1)
        If IsWriteNew Then
            If pumpstate Then
                widevalue = 1
            Else
                widevalue = 0
            End If
            ReDim DataBuffer(1)

            DataBuffer(0) = CByte(1)
            DataBuffer(1) = widevalue

        End If

        Do
            retCode = SendCommand(GasCommand.REMOTE_CMD_CTRL_PUMP, DataBuffer, DataBuffer.Length, ResponsePacket)
        Loop While retCode = GasCode.WAITING_ANSWER
        If IsWriteNew = False Then
            pumpstate = False
        End If
        If retCode = GasCode.SUCCESS Then
            retCode = GasCode.FAILURE
            If ResponsePacket.DataLen >= 2 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    widevalue = ResponsePacket.Data(1)
                    If IsWriteNew = False Then
                        If widevalue = 0 Then
                            pumpstate = False
                        Else
                            pumpstate = True
                        End If
                    End If
                    retCode = GasCode.SUCCESS
                End If
            ElseIf ResponsePacket.DataLen > 0 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    retCode = GasCode.SUCCESS
                End If
            End If
        End If
        Return retCode

    End Function
    ''' <summary>
    ''' A read resets inlet to FF before checking the reply. Unlike the pump and lock requests, a
    ''' two-byte reply overwrites inlet on writes too, so the caller sees the value the device sent
    ''' back.
    ''' </summary>
    Public Function ReqSetGasInlet(ByRef inlet As GasInletType, ByVal IsWriteNew As Boolean) As GasCode
        Dim retCode As GasCode
        Dim DataBuffer() As Byte
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim widevalue As Byte

        On Error Resume Next
        ReDim DataBuffer(-1)
        If IsWriteNew Then
            widevalue = inlet
            ReDim DataBuffer(1)

            DataBuffer(0) = CByte(1)
            DataBuffer(1) = widevalue
        End If
        Do
            retCode = SendCommand(GasCommand.REMOTE_CMD_CTRL_GASINLETPORT, DataBuffer, DataBuffer.Length, ResponsePacket)
        Loop While retCode = GasCode.WAITING_ANSWER
        If IsWriteNew = False Then
            inlet = GasInletType.FF
        End If
        If retCode = GasCode.SUCCESS Then
            retCode = GasCode.FAILURE
            If ResponsePacket.DataLen >= 2 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    widevalue = ResponsePacket.Data(1)
                    ' The raw byte is stored as it is, without checking that it names a defined
                    ' GasInletType.
                    inlet = widevalue
                    retCode = GasCode.SUCCESS
                End If
            ElseIf ResponsePacket.DataLen > 0 Then
                If ResponsePacket.Data(0) = 1 Then 'this means success on device
                    retCode = GasCode.SUCCESS
                End If
            End If
        End If

        Return retCode

    End Function

    ''' <summary>
    ''' Asks the device to switch speed, and changes CommObj.Baudrate only after the device
    ''' acknowledges at the old speed.
    ''' </summary>
    Public Function ReqChangeBaudrate(ByVal baudrate As Integer) As GasCode
        Dim returncode As GasCode
        Dim ResponsePacket As New CComStream.GASPACKET
        Dim DataBuffer() As Byte
        Dim saveBgp As Boolean
        Dim conta As Integer

        On Error Resume Next
        Dim baudcode As Integer = baudrate
        ' 115200 does not fit in two bytes, so it is sent as the code 115. Other rates go out
        ' unchanged, low byte first: 9600, for example, is sent as 128 and 37.
        If baudcode = 115200 Then
            baudcode = 115
        End If

        ' The array has four bytes and all four are sent, the last one staying 0.
        ReDim DataBuffer(3)
        DataBuffer(0) = CByte(1)
        DataBuffer(1) = CByte(baudcode And &HFF)
        DataBuffer(2) = CByte((baudcode >> 8) And &HFF)

        conta = 0
        ' HaltBackgroundProcess is held True during the exchange and then restored to its saved
        ' value rather than forced to False.
        saveBgp = HaltBackgroundProcess
        HaltBackgroundProcess = True

        Do
            returncode = SendCommand(GasCommand.REMOTE_CMD_CHANGE_BAUDRATE, DataBuffer, DataBuffer.Length, ResponsePacket)

            ' Any reply ends the loop, and the method returns SUCCESS either way. Only an ack of 1
            ' changes the port speed.
            If returncode = GasCode.SUCCESS Then
                If ResponsePacket.DataLen > 0 Then
                    If ResponsePacket.Data(0) = 1 Then
                        DebugOut("Change baudrate: " & CommObj.Baudrate.ToString, "new baudrate=" & baudrate.ToString)
                        CommObj.Baudrate = baudrate
                        Exit Do
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            ElseIf returncode = GasCode.WAITING_ANSWER Then
                Continue Do
            Else
                If conta < 3 Then
                    conta += 1
                Else
                    Exit Do
                End If
            End If
        Loop

        ' The saved flag is restored on every exit path of the loop, because each one leaves
        ' through Exit Do.
        HaltBackgroundProcess = saveBgp

        Return returncode

    End Function

End Class
