Imports System.IO
Imports AutoGasLib

''' <summary>
''' The program's own simulated gas analyser, used on the simulator channel in place of the device.
''' CComStream hands it each frame it sends ([length = data + 4][command][data][16-bit sum of the
''' bytes before it, low byte first]); the answer is a frame of the same layout that echoes the
''' command, queued for ReadBytes one frame per read. Readings, pressures and test outcomes are
''' worked out from the public fields below, which frmSimCtrl may change at any time. Time-driven
''' state (pressures, running procedures) moves on each time a frame comes in.
''' </summary>
Public Class Simulator

    '--- Engine and exhaust at the sampling probe ---
    Public Co As Single = 0.3F              ' % vol
    Public Co2 As Single = 14.5F            ' % vol
    Public O2 As Single = 0.5F              ' % vol
    Public Hc As Single = 80                ' ppm (hexane)
    Public NOx As Single = 50               ' ppm
    Public Rpm As Single = 800
    Public OilTemp As Single = 80           ' deg C
    ' Lambda is worked out from the gases by the Brettschneider formula unless this is above 0.
    Public LambdaOverride As Single = 0
    Public Pef As Single = 0.52F
    Public SmokeOpacity As Single = 0
    Public SmokeOpacity2 As Single = 0

    '--- Bench and surroundings ---
    Public AmbientTemp As Single = 22       ' deg C
    Public DetectorTemp As Single = 40      ' deg C
    Public AmbientPressure As Single = 1013 ' mbar
    Public WarmUpSeconds As Single = 0      ' warm-up time left; counts down while above 0
    Public OnBattery As Boolean = False
    ' A smoke meter paired through the analyser (its serial number) is reported connected.
    Public SmokeMeterConnected As Boolean = False
    Public SmokeSerialNo As UInt32 = 0
    Public Obd2Connected As Boolean = False ' OBD2 link to the vehicle, started and stopped by the program
    Public ExtraErrors As UInt32 = 0        ' further GasErrorCode bits to report
    ' What the bench reads on the calibration-gas port.
    Public CalGasCo As Single = 3.5F
    Public CalGasCo2 As Single = 14.0F
    Public CalGasHc As Single = 2000
    Public ZeroAirHc As Single = 0          ' ppm HC in the zero air; zeroing fails from 20 ppm

    '--- Sampling line ---
    Public ProbeSealed As Boolean = True    ' leak-check stopper fitted on the probe when the leak test asks for it
    Public LeakRate As Single = 2           ' mbar/s that leak into the sealed line
    Public PumpVacuum As Single = 350       ' mbar the pump pulls a sealed line down to
    Public HcResidue As Single = 5          ' ppm HC hang-up in the line; the HC test fails from 20 ppm
    Public VacuumPressure As Single = 1013  ' mbar in the sampling line (worked out)
    Public PumpOn As Boolean = False
    Public Inlet As GasInletType = GasInletType.ExhaustGas

    '--- Device records ---
    Public SerialNo As String = "00001"
    Public Manufacturer As String = "AutoGas"
    Public ProductName As String = "Gas Analyser"
    Public ModelName As String = "Simulator"
    Public BuildDate As String = "2024-01-01"
    Public FirmwareVersion As String = "v2.05"
    Public BluetoothName As String = "SIM00001"
    Public ZigbeeMac As String = "0000000000000000"
    Public BenchSerialNo As String = "GB0001"
    Public BenchVersion As String = "2.4"
    Public BenchBuildDate As String = "2024-01-01"
    Public RegionCode As REGION_CODE = REGION_CODE.REGION_UK
    Public ModelType As DEV_MODELTYPE = DEV_MODELTYPE.FIVEGAS
    Public FuelType As GTFuelType = GTFuelType.PETROL
    Public ClockOffset As TimeSpan = TimeSpan.Zero
    Public GasCalibDate As DateTime = DateTime.Now.Date.AddDays(-30)
    Public SmokeCalibDate As DateTime = DateTime.Now.Date.AddDays(-30)
    Public GasCalibPeriod As Byte = 6       ' months
    Public SmokeCalibPeriod As Byte = 6     ' months
    Public StationName As String = "Simulated Test Station"
    Public StationAddress As String = ""
    Public StationNumber As String = "SIM001"
    Public LoggedIn As Boolean = False
    ' Tests run on the simulator, oldest first, in the record layout ConvertDetailedTestBytes reads.
    Public StoredTests As New List(Of Byte())
    Public TotalTestsEver As Integer = 0

    Private Const PROC_NONE As Integer = 0
    Private Const PROC_LEAK As Integer = 1
    Private Const PROC_ZERO As Integer = 2
    Private Const PROC_HC As Integer = 3
    Private Const PROC_TEST As Integer = 4

    Private Const LEAK_SEALED_PRESSURE As Single = 780   ' mbar the line must reach before the hold
    Private Const LEAK_MAX_RISE As Single = 160          ' mbar rise that fails the hold
    Private Const HC_LIMIT As Single = 20                ' ppm

    ' Return codes the program looks for (CGasMeter.Requests.vb): login granted, command accepted.
    Private Const ACCESS_GRANTED As Byte = GAReturnCode.rcAckAccessGranted
    Private Const COMMAND_ACCEPTED As Byte = GAReturnCode.rcAckCommandAccepted

    Private DemoFile As String
    Private IsOpen As Boolean = False
    Private Lock As New Object
    Private InBuffer As New List(Of Byte)
    Private OutFrames As New Queue(Of Byte())
    Private LastUpdate As DateTime = DateTime.Now
    Private LastFrameOut As DateTime = DateTime.Now

    Private Settings As New Dictionary(Of Integer, Byte())

    ' Firmware and database uploads: the last database taken, and the upload under way.
    Public EmissionDb() As Byte
    Private Const EMISSIONDB_SIGNATURE As UShort = 21625
    Private UploadCmd, UploadKey, UploadLastId As Byte
    Private UploadSize As Integer
    Private UploadData As List(Of Byte)
    Private UploadLastReply() As Byte
    Private SelectedTest As Integer = -1

    Private Proc As Integer = PROC_NONE
    Private ProcPhase As Integer
    Private PhaseStart As DateTime
    Private ProcSavedPump As Boolean
    Private ProcSavedInlet As GasInletType
    Private LeakStartPressure As Single
    Private LeakFailed, ZeroFailed, HcFailed As Boolean
    Private TestComplete, TestPassed As Boolean
    Private TestSeq As UInt16 = 0
    Private Instruction As String = ""
    Private Countdown As String = ""
    Private InstructionId As Byte = 0

    ' The test being run: start parameters and the samples taken.
    Private TestParams() As Byte
    Private TestStart As DateTime
    Private FastIdleSample(), IdleSample(), InitSample() As Single

    Public Sub New(demoFile As String)
        Me.DemoFile = demoFile
    End Sub

    Public Function Open() As Integer
        SyncLock Lock
            InBuffer.Clear()
            OutFrames.Clear()
            LastUpdate = DateTime.Now
            IsOpen = True
        End SyncLock
        Return 1
    End Function

    Public Sub Close()
        SyncLock Lock
            IsOpen = False
            InBuffer.Clear()
            OutFrames.Clear()
        End SyncLock
    End Sub

    Public Function IsClientConnected() As Boolean
        Return IsOpen
    End Function

    Public Function IsRunning() As Boolean
        Return IsOpen
    End Function

    ''' <summary>
    ''' Takes bytes from the program. Every whole frame among them is answered at once; a frame with
    ''' a wrong sum is dropped unanswered, as a garbled line would be, and the sender times out.
    ''' </summary>
    Public Function Send(ByRef bytes() As Byte, offset As Integer, count As Integer, IsFromThread As Boolean) As Integer
        If Not IsOpen Then Return -1
        SyncLock Lock
            For i As Integer = offset To offset + count - 1
                InBuffer.Add(bytes(i))
            Next
            Do While InBuffer.Count > 0
                Dim frameLen As Integer = InBuffer(0)
                If frameLen < 4 Then
                    InBuffer.RemoveAt(0)
                    Continue Do
                End If
                If InBuffer.Count < frameLen Then Exit Do
                Dim frame() As Byte = InBuffer.GetRange(0, frameLen).ToArray()
                InBuffer.RemoveRange(0, frameLen)
                Dim sum As UInt16 = 0
                For i As Integer = 0 To frameLen - 3
                    sum = CUShort((CInt(sum) + frame(i)) And &HFFFF)
                Next
                If (frame(frameLen - 2) Or (CInt(frame(frameLen - 1)) << 8)) <> sum Then Continue Do
                Dim data(frameLen - 5) As Byte
                Array.Copy(frame, 2, data, 0, frameLen - 4)
                Update()
                Dim reply() As Byte = Answer(frame(1), data)
                If reply IsNot Nothing Then OutFrames.Enqueue(MakeFrame(frame(1), reply))
            Loop
        End SyncLock
        Return count
    End Function

    ''' <summary>
    ''' Copies the next waiting answer frame into buffer from Ptr on and returns its length. Only one
    ''' frame goes out per call, because CComStream parses one frame per read.
    ''' </summary>
    Public Function ReadBytes(ByRef buffer() As Byte, Ptr As Integer) As Integer
        SyncLock Lock
            ' After half a second with nothing to send the device sends a ping, so the link's
            ' watchdog (CComStream) keeps the line open while the program does not poll.
            If IsOpen AndAlso OutFrames.Count = 0 AndAlso (DateTime.Now - LastFrameOut).TotalMilliseconds > 500 Then OutFrames.Enqueue(MakeFrame(GasCommand.CMD_PING, New Byte() {}))
            If Not IsOpen OrElse OutFrames.Count = 0 Then Return 0
            Dim frame() As Byte = OutFrames.Peek()
            If Ptr + frame.Length > buffer.Length Then Return 0
            OutFrames.Dequeue()
            LastFrameOut = DateTime.Now
            Array.Copy(frame, 0, buffer, Ptr, frame.Length)
            Return frame.Length
        End SyncLock
    End Function

    Public Function GetBytesToRead() As Integer
        SyncLock Lock
            Dim n As Integer = 0
            For Each f As Byte() In OutFrames
                n += f.Length
            Next
            Return n
        End SyncLock
    End Function

    Private Shared Function MakeFrame(cmd As Byte, data() As Byte) As Byte()
        Dim frame(data.Length + 3) As Byte
        frame(0) = CByte(data.Length + 4)
        frame(1) = cmd
        Array.Copy(data, 0, frame, 2, data.Length)
        Dim sum As Integer = 0
        For i As Integer = 0 To data.Length + 1
            sum += frame(i)
        Next
        frame(data.Length + 2) = CByte(sum And &HFF)
        frame(data.Length + 3) = CByte((sum >> 8) And &HFF)
        Return frame
    End Function

#Region "Answers"

    Private Function Answer(cmd As Byte, data() As Byte) As Byte()
        Dim w As BinaryWriter = Nothing
        Dim ms As MemoryStream = Nothing
        Select Case CType(cmd, GasCommand)
            Case GasCommand.REMOTE_CMD_LOGIN
                ' 1, user, 0, password, 0. Any user is let in.
                LoggedIn = True
                Return New Byte() {1, ACCESS_GRANTED}
            Case GasCommand.REMOTE_CMD_LOGOUT
                LoggedIn = False
                Return Ack()

            Case GasCommand.REMOTE_CMD_SENDSTATUS
                Return StatusReply(If(data.Length > 1, data(1), InstructionId))
            Case GasCommand.REMOTE_CMD_PROMPT
                Dim txt() As Byte = Text1252(Instruction & vbCr & Countdown)
                Dim r(txt.Length + 2) As Byte
                r(0) = 1
                r(1) = InstructionId
                Array.Copy(txt, 0, r, 2, txt.Length)
                Return r
            Case GasCommand.REMOTE_CMD_GASBENCH_DATA
                Return GasBenchData()
            Case GasCommand.REMOTE_CMD_GASBENCH_STATUS
                Return GasBenchStatus()

            Case GasCommand.REMOTE_CMD_INFO_SERIALNO
                Return TextReply(SerialNo)
            Case GasCommand.REMOTE_CMD_INFO_MANUFACTURER
                Return TextReply(Manufacturer)
            Case GasCommand.REMOTE_CMD_INFO_PRODUCTNAME
                Return TextReply(ProductName)
            Case GasCommand.REMOTE_CMD_INFO_MODELNAME
                Return TextReply(ModelName)
            Case GasCommand.REMOTE_CMD_INFO_BUILDDATE
                Return TextReply(BuildDate)
            Case GasCommand.REMOTE_CMD_INFO_VERSION
                Return TextReply(FirmwareVersion)
            Case GasCommand.REMOTE_CMD_CONF_BLUETOOTH_NAME
                If IsWrite(data) Then
                    BluetoothName = ZeroText(data, 1)
                    Return Ack()
                End If
                Return TextReply(BluetoothName)
            Case GasCommand.REMOTE_CMD_INFO_ZIGBEEMAC
                Return TextReply(ZigbeeMac)
            Case GasCommand.REMOTE_CMD_CONF_SERIAL
                SerialNo = ZeroText(data, 1)
                Return Ack()
            Case GasCommand.REMOTE_CMD_INFO_GASBENCH_DEVINFO
                Dim r(30) As Byte
                r(0) = 1
                PutFixedText(r, 1, BenchSerialNo, 10)
                PutFixedText(r, 11, BenchVersion, 10)
                PutFixedText(r, 21, BenchBuildDate, 10)
                Return r
            Case GasCommand.REMOTE_CMD_INFO_REGION_CODE
                Return New Byte() {1, CByte(RegionCode)}
            Case GasCommand.REMOTE_CMD_CONF_MODELTYPE
                If IsWrite(data) Then ModelType = CType(data(1), DEV_MODELTYPE)
                Return New Byte() {1, CByte(ModelType)}
            Case GasCommand.REMOTE_CMD_INFO_VTS
                If IsWrite(data) Then
                    Dim p As Integer = 1
                    StationName = LenText(data, p)
                    StationAddress = LenText(data, p)
                    StationNumber = LenText(data, p)
                End If
                ms = New MemoryStream : w = New BinaryWriter(ms)
                w.Write(CByte(1))
                For Each s As String In New String() {StationName, StationAddress, StationNumber}
                    Dim b() As Byte = Text1252(If(s, ""))
                    w.Write(CByte(b.Length + 1))
                    w.Write(b)
                    w.Write(CByte(0))
                Next
                Return ms.ToArray()

            Case GasCommand.REMOTE_CMD_INFO_DATETIME
                Dim t As DateTime = DeviceTime()
                Return New Byte() {1, CByte(t.Year - 2000), CByte(t.Month), CByte(t.Day), CByte(t.Hour), CByte(t.Minute), CByte(t.Second)}
            Case GasCommand.REMOTE_CMD_CONF_DATETIME
                Try
                    Dim t As New DateTime(2000 + data(1), data(2), data(3), data(4), data(5), data(6))
                    ClockOffset = t - DateTime.Now
                Catch ex As Exception
                    Return Nak(GAReturnCode.RC_CLOCK_FAILED)
                End Try
                Return Ack()
            Case GasCommand.REMOTE_CMD_CONF_BOARD_VERSION
                ' 1, main board and RPM board as Int16. The reply puts the EEPROM version (2) first.
                If IsWrite(data) AndAlso data.Length >= 5 Then Settings(cmd) = New Byte() {1, 2, data(1), data(2), data(3), data(4)}
                Return Setting(cmd, New Byte() {1, 2, 1, 0, 1, 0})

            Case GasCommand.REMOTE_CMD_INFO_CALIBRATION
                If data.Length > 1 AndAlso data(1) = 2 Then Return SmokeCertificate()
                Return GasCertificate()
            Case GasCommand.REMOTE_CMD_SET_CALIB_DATE
                Return CalibDateReply(data)
            Case GasCommand.REMOTE_CMD_SET_CALIB_EXPIRYPERIOD
                ' Write: 1, device, stamp (2), period, XOR. Read: 1, device, any.
                Dim isSmoke As Boolean = data.Length > 1 AndAlso data(1) = MeterType.SmokeMeter
                If data.Length >= 6 Then
                    If isSmoke Then SmokeCalibPeriod = data(4) Else GasCalibPeriod = data(4)
                End If
                Return New Byte() {1, If(data.Length > 1, data(1), CByte(1)), If(isSmoke, SmokeCalibPeriod, GasCalibPeriod)}

            Case GasCommand.REMOTE_CMD_LEAKTEST_RUN
                Return StartProc(PROC_LEAK)
            Case GasCommand.REMOTE_CMD_ZEROTEST_RUN
                Return StartProc(PROC_ZERO)
            Case GasCommand.REMOTE_CMD_HCTEST_RUN
                Return StartProc(PROC_HC)
            Case GasCommand.REMOTE_CMD_CALIBRATION_RUN
                Return RunCalibration(data)
            Case GasCommand.REMOTE_CMD_TEST_START
                TestParams = data
                Return StartProc(PROC_TEST)
            Case GasCommand.REMOTE_CMD_TEST_STOP
                If Proc = PROC_TEST Then
                    StoreTest(True)
                    EndProc("Test aborted")
                End If
                Return Ack()

            Case GasCommand.REMOTE_CMD_INFO_TOTALTESTSAVAIL
                Return CountReply(StoredTests.Count)
            Case GasCommand.REMOTE_CMD_INFO_TOTALTESTSEVER
                Return CountReply(TotalTestsEver)
            Case GasCommand.REMOTE_CMD_UPLOAD_TESTS
                ' 1, test number as text, 0. Number n is the n-th stored test, oldest first.
                Dim n As Integer
                If Integer.TryParse(ZeroText(data, 1), n) AndAlso n >= 1 AndAlso n <= StoredTests.Count Then
                    SelectedTest = n - 1
                    Return Ack()
                End If
                Return Nak(GAReturnCode.RC_INVALID_TEST_NO)
            Case GasCommand.REMOTE_CMD_TESTDATA_DETAILED
                Return TestBlock(If(data.Length > 0, data(0), CByte(0)))
            Case GasCommand.REMOTE_CMD_DELETE_ALL_TESTS, GasCommand.REMOTE_CMD_MEMORY_FORMAT
                StoredTests.Clear()
                SelectedTest = -1
                Return Ack()

            Case GasCommand.REMOTE_CMD_CTRL_PUMP
                If IsWrite(data) Then PumpOn = (data(1) <> 0)
                Return New Byte() {1, If(PumpOn, CByte(1), CByte(0))}
            Case GasCommand.REMOTE_CMD_CTRL_GASINLETPORT
                If IsWrite(data) Then Inlet = CType(data(1), GasInletType)
                Return New Byte() {1, CByte(Inlet)}
            Case GasCommand.REMOTE_CMD_SET_FUEL_TYPE
                If IsWrite(data) Then FuelType = CType(data(1), GTFuelType)
                Return New Byte() {1, CByte(FuelType)}

            Case GasCommand.REMOTE_CMD_CONF_RPM_CHANNEL, GasCommand.REMOTE_CMD_RPM_SETCHANNEL
                Return ByteSetting(GasCommand.REMOTE_CMD_RPM_SETCHANNEL, data, CByte(GTRpmType.InductivePickup))
            Case GasCommand.REMOTE_CMD_RPM_CYLINDERS
                Return ByteSetting(cmd, data, 4)
            Case GasCommand.REMOTE_CMD_CONF_STROKES, GasCommand.REMOTE_CMD_RPM_STROKE
                Return ByteSetting(GasCommand.REMOTE_CMD_RPM_STROKE, data, 4)
            Case GasCommand.REMOTE_CMD_SET_LOCK_UNIT
                Return ByteSetting(cmd, data, CByte(UNIT_ACIVATION_STATE.ACTIVATED))
            Case GasCommand.REMOTE_CMD_SET_SMOKE_FASTPASS
                Return ByteSetting(cmd, data, 0)
            Case GasCommand.REMOTE_CMD_SET_CALIB_WCFILTER
                ' Write: 1, stamp (2), filter x 100 (2), XOR. Reply: 1, filter x 100.
                If data.Length >= 6 Then Settings(cmd) = New Byte() {1, data(3), data(4)}
                Return Setting(cmd, New Byte() {1, &H88, &H13})
            Case GasCommand.REMOTE_CMD_SET_WEEKLYCHECK
                ' Write: 1, year (2), month, day, hour, minute, second, status. The reply adds the
                ' weekly filter as a Single.
                If data.Length >= 9 Then Settings(cmd) = data.Clone()
                Dim d As DateTime = SmokeCalibDate
                Dim stored() As Byte = Setting(cmd, New Byte() {1, CByte(d.Year And &HFF), CByte(d.Year >> 8), CByte(d.Month), CByte(d.Day), 0, 0, 0, CByte(WeeklyCheckStatus.PASS)})
                Dim filter() As Byte = Setting(GasCommand.REMOTE_CMD_SET_CALIB_WCFILTER, New Byte() {1, &H88, &H13})
                ms = New MemoryStream : w = New BinaryWriter(ms)
                w.Write(stored, 0, 9)
                w.Write(CSng((filter(1) Or (CInt(filter(2)) << 8)) / 100.0))
                Return ms.ToArray()
            Case GasCommand.REMOTE_CMD_SENSOR_TEMPERATURE
                Return SensorTemperature(data)
            Case GasCommand.REMOTE_CMD_GASBENCH_OFFSET_FORMULA, GasCommand.REMOTE_CMD_GASBENCH_O2_VOLT_THRESHOLD
                ' First byte 1 writes the Singles that follow, 0 reads them back.
                If data.Length > 1 AndAlso data(0) = 1 Then Settings(cmd) = data.Clone()
                ms = New MemoryStream : w = New BinaryWriter(ms)
                w.Write(CByte(1))
                If cmd = GasCommand.REMOTE_CMD_GASBENCH_OFFSET_FORMULA Then
                    For i As Integer = 0 To 4
                        w.Write(1.0F) : w.Write(0.0F)
                    Next
                Else
                    w.Write(0.005F) : w.Write(0.1F) : w.Write(45.0F) : w.Write(40.0F)
                End If
                Return Setting(cmd, ms.ToArray())
            Case GasCommand.REMOTE_CMD_WIFI_TCPIP_GA, GasCommand.REMOTE_CMD_WIFI_TCPIP_SM
                Return TcpIpSettings(cmd, data)
            Case GasCommand.REMOTE_CMD_WIFI_SETTING_GA, GasCommand.REMOTE_CMD_WIFI_SETTING_SM,
                 GasCommand.REMOTE_CMD_SET_SMOKE_LIMITS, GasCommand.REMOTE_CMD_SET_SMOKECALIB,
                 GasCommand.REMOTE_CMD_CONF_TEMP_CHANNEL
                ' Stored as written and read back as stored.
                If IsWrite(data) Then Settings(cmd) = data.Clone()
                Return Setting(cmd, DefaultSetting(cmd))
            Case GasCommand.REMOTE_CMD_WIFI_DEFAULT_GA, GasCommand.REMOTE_CMD_WIFI_DEFAULT_SM
                Settings.Remove(If(cmd = GasCommand.REMOTE_CMD_WIFI_DEFAULT_GA, GasCommand.REMOTE_CMD_WIFI_SETTING_GA, GasCommand.REMOTE_CMD_WIFI_SETTING_SM))
                Settings.Remove(If(cmd = GasCommand.REMOTE_CMD_WIFI_DEFAULT_GA, GasCommand.REMOTE_CMD_WIFI_TCPIP_GA, GasCommand.REMOTE_CMD_WIFI_TCPIP_SM))
                Return Ack()

            Case GasCommand.CMD_SMOKEMETER_SERIAL_ACCESS
                ' 1, access, serial as UInt32. Writing a serial (to the analyser's cache or the smoke
                ' meter) pairs the smoke meter. Reply: 1, access, serial.
                If data.Length >= 6 AndAlso (data(1) = SMOKEMETER_SERIALNO.WRITE_TO_GA_CACHE OrElse data(1) = SMOKEMETER_SERIALNO.WRITE_TO_SMOKE_METER) Then
                    SmokeSerialNo = BitConverter.ToUInt32(data, 2)
                    SmokeMeterConnected = True
                End If
                ms = New MemoryStream : w = New BinaryWriter(ms)
                w.Write(CByte(1)) : w.Write(If(data.Length > 1, data(1), CByte(0))) : w.Write(SmokeSerialNo)
                Return ms.ToArray()
            Case GasCommand.REMOTE_CMD_RPM_BTOBD2
                ' 1, then 1 starts the OBD2 link and 0 stops it.
                If IsWrite(data) Then Obd2Connected = (data(1) <> 0)
                Return Ack()
            Case GasCommand.REMOTE_CMD_SMOKEMETER_REQ_CMD
                ' 1, smoke meter command. Reply: accepted, then the smoke meter's own answer.
                Return New Byte() {COMMAND_ACCEPTED, CByte(If(SmokeMeterConnected, SmokemeterRtn.SM_RTN_OK, SmokemeterRtn.SM_RTN_DEVICE_NOT_CONNECTED))}
            Case GasCommand.REMOTE_CMD_ICAL_INSTALL_NEW_O2_SENSOR, GasCommand.REMOTE_CMD_ICAL_INSTALL_NEW_NOX_SENSOR,
                 GasCommand.REMOTE_CMD_ICAL_RESTORE_EEPROM_DEFAULT
                ' The check byte sent is echoed before the return code.
                Return New Byte() {1, If(data.Length > 1, data(1), CByte(0)), COMMAND_ACCEPTED}
            Case GasCommand.REMOTE_CMD_LAUNCH_BOOTLOADER
                ' 1, &HA starts the bootloader; the reply is 1.
                If data.Length >= 2 AndAlso data(0) = 1 AndAlso data(1) = &HA Then Return New Byte() {1}
                Return Nak(GAReturnCode.RC_ERROR)
            Case GasCommand.CMD_FIRMWARE_UPLOAD, GasCommand.CMD_DATABASE_UPLOAD
                Return Upload(cmd, data)
            Case GasCommand.REMOTE_CMD_RPM_INITDATA
                Return RpmSpectrum(0)
            Case GasCommand.REMOTE_CMD_RPM_FFTDATA
                Return RpmSpectrum(1)
            Case GasCommand.REMOTE_CMD_WEEKLY_CHECK_RUN, GasCommand.REMOTE_CMD_ZEROSMOKE_RUN,
                 GasCommand.REMOTE_CMD_RPM_CALIBRATE, GasCommand.REMOTE_CMD_PRINT_LINE,
                 GasCommand.REMOTE_CMD_WIFI_RESTART_GA,
                 GasCommand.REMOTE_CMD_WIFI_RESTART_SM, GasCommand.REMOTE_CMD_SMOKEMETER_REQ_CALREAD,
                 GasCommand.REMOTE_CMD_SMOKEMETER_REQ_CALFLUSH, GasCommand.REMOTE_CMD_CHANGE_BAUDRATE,
                 GasCommand.REMOTE_CMD_UI_SETENTRY
                Return Ack()
        End Select
        ' Anything else (smoke meter pass-through, remote UI messages) is not supported here: the
        ' device's negative answer.
        Return Nak(GAReturnCode.RC_ERROR)
    End Function

    ''' <summary>
    ''' Firmware (60-byte chunks) and emissions database (70) uploads. The opening request is 0, 1, the
    ''' XOR key, the size as text and 0, answered 1. Each data packet is its id (1 to 254, then 1 again)
    ''' and the bytes XORed with the key, answered 1, id; a repeated id gets the same answer again
    ''' without its bytes being kept twice, and id 255 stops the upload. When all bytes are in, a
    ''' firmware image's version text (such as "v2.06") becomes the version reported; a database must
    ''' open with the signature EmissionsDatabase writes, else its last packet is refused.
    ''' </summary>
    Private Function Upload(cmd As Byte, data() As Byte) As Byte()
        If data.Length >= 3 AndAlso data(0) = 0 AndAlso data(1) = 1 Then
            If Not Integer.TryParse(ZeroText(data, 3), UploadSize) OrElse UploadSize < 0 Then Return Nak(GAReturnCode.RC_ERROR)
            UploadCmd = cmd
            UploadKey = data(2)
            UploadLastId = 0
            UploadData = New List(Of Byte)
            Return New Byte() {1}
        End If
        If UploadData Is Nothing OrElse cmd <> UploadCmd OrElse data.Length < 1 Then Return Nak(GAReturnCode.RC_ERROR)
        Dim id As Byte = data(0)
        If id = 255 Then
            UploadData = Nothing
            Return New Byte() {1, id}
        End If
        If id = UploadLastId Then Return UploadLastReply
        If id <> If(UploadLastId >= 254, 1, UploadLastId + 1) Then Return Nak(GAReturnCode.RC_ERROR)
        UploadLastId = id
        UploadLastReply = New Byte() {1, id}
        For i As Integer = 1 To data.Length - 1
            UploadData.Add(data(i) Xor UploadKey)
        Next
        If UploadData.Count > UploadSize Then
            UploadLastReply = Nak(GAReturnCode.RC_ERROR)
        ElseIf UploadData.Count = UploadSize Then
            Dim image() As Byte = UploadData.ToArray()
            If cmd = GasCommand.CMD_DATABASE_UPLOAD Then
                If image.Length < 13 OrElse BitConverter.ToUInt16(image, 0) <> EMISSIONDB_SIGNATURE Then
                    UploadLastReply = Nak(GAReturnCode.RC_CRC_ERROR)
                Else
                    EmissionDb = image
                End If
            Else
                Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(System.Text.Encoding.GetEncoding(1252).GetString(image), "v\d+\.\d+")
                If m.Success Then FirmwareVersion = m.Value
            End If
        End If
        Return UploadLastReply
    End Function

    ''' <summary>
    ''' RPM spectrum: 1, type (0 initial, 1 current), channel, cylinders, stroke, noise level, sample
    ''' count, sampling frequency and rpm as Int16, peak count, then magnitude and frequency (Singles)
    ''' of each peak: the firing frequency of Rpm with the cylinders and stroke set, and its harmonics.
    ''' </summary>
    Private Function RpmSpectrum(type As Byte) As Byte()
        Const PEAKS As Integer = 12
        Dim chan As Byte = Setting(GasCommand.REMOTE_CMD_RPM_SETCHANNEL, New Byte() {1, CByte(GTRpmType.InductivePickup)})(1)
        Dim cyl As Byte = Setting(GasCommand.REMOTE_CMD_RPM_CYLINDERS, New Byte() {1, 4})(1)
        Dim stroke As Byte = Setting(GasCommand.REMOTE_CMD_RPM_STROKE, New Byte() {1, 4})(1)
        ' Each cylinder fires once every stroke / 2 turns.
        Dim fire As Single = CSng(Rpm / 60 * cyl * 2 / Math.Max(CInt(stroke), 2))
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(New Byte() {1, type, chan, cyl, stroke, 3, 128})
        w.Write(CShort(2000)) : w.Write(CShort(Rpm)) : w.Write(CByte(PEAKS))
        For k As Integer = 1 To PEAKS
            w.Write(CSng(60 / k)) : w.Write(fire * k)
        Next
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Positive answer: 1, then the accepted code. Replies are read either at Data(0) or at Data(1)
    ''' by the callers, and both hold the accepted code here.
    ''' </summary>
    Private Shared Function Ack() As Byte()
        Return New Byte() {1, COMMAND_ACCEPTED}
    End Function

    Private Shared Function Nak(code As GAReturnCode) As Byte()
        Return New Byte() {0, CByte(code)}
    End Function

    Private Shared Function IsWrite(data() As Byte) As Boolean
        Return data.Length >= 2 AndAlso data(0) = 1
    End Function

    Private Function Setting(cmd As Integer, defaultValue() As Byte) As Byte()
        If Settings.ContainsKey(cmd) Then Return Settings(cmd)
        Return defaultValue
    End Function

    ''' <summary>
    ''' A one-byte setting: 1, value writes it; an empty request reads it. The reply is 1, value.
    ''' </summary>
    Private Function ByteSetting(key As Integer, data() As Byte, defaultValue As Byte) As Byte()
        If IsWrite(data) Then Settings(key) = New Byte() {1, data(1)}
        Return Setting(key, New Byte() {1, defaultValue})
    End Function

    Private Function DefaultSetting(cmd As Byte) As Byte()
        Select Case CType(cmd, GasCommand)
            Case GasCommand.REMOTE_CMD_SET_SMOKE_LIMITS
                ' 1, unit, fast test, temperature limit, then seven Single limits.
                Dim ms As New MemoryStream
                Dim w As New BinaryWriter(ms)
                w.Write(New Byte() {1, CByte(SmokeUnit.Absorption), 0, 60})
                For Each v As Single In New Single() {2.5F, 3.0F, 1.5F, 0.7F, 0.7F, 0.7F, 0.7F}
                    w.Write(v)
                Next
                Return ms.ToArray()
            Case GasCommand.REMOTE_CMD_WIFI_SETTING_GA, GasCommand.REMOTE_CMD_WIFI_SETTING_SM
                ' 1, mode, authentication, SSID, 0, password, 0, channel.
                Return New Byte() {1, CByte(WiFiModes.AP), 0, 0, 0, 1}
        End Select
        Return New Byte() {1, COMMAND_ACCEPTED}
    End Function

    Private Function TcpIpSettings(cmd As Byte, data() As Byte) As Byte()
        ' Write and reply: 1, three addresses of 4 bytes (gas: ip, mask, gateway; smoke: ip,
        ' gateway, mask), port as UInt16. Until one is written, the address a device has in direct
        ' mode: 10.10.10.10, mask 255.255.255.0.
        If data.Length >= 15 AndAlso data(0) = 1 Then
            Dim r(14) As Byte
            Array.Copy(data, 0, r, 0, 15)
            Settings(cmd) = r
        End If
        If cmd = GasCommand.REMOTE_CMD_WIFI_TCPIP_GA Then
            Return Setting(cmd, New Byte() {1, 10, 10, 10, 10, 255, 255, 255, 0, 10, 10, 10, 10, &HC9, &HB})
        End If
        Return Setting(cmd, New Byte() {1, 10, 10, 10, 10, 10, 10, 10, 10, 255, 255, 255, 0, &HC8, &HB})
    End Function

    Private Function SensorTemperature(data() As Byte) As Byte()
        ' Write: 1, point 1 (temperature, ADC), point 2 (temperature, ADC) as Singles, XOR.
        If data.Length >= 18 AndAlso data(0) = 1 Then
            Settings(GasCommand.REMOTE_CMD_SENSOR_TEMPERATURE) = data.Clone()
            Return New Byte() {1}
        End If
        Dim p() As Byte = Setting(GasCommand.REMOTE_CMD_SENSOR_TEMPERATURE, Nothing)
        Dim t1 As Single = 0, a1 As Single = 1000, t2 As Single = 50, a2 As Single = 3000
        If p IsNot Nothing Then
            t1 = BitConverter.ToSingle(p, 1) : a1 = BitConverter.ToSingle(p, 5)
            t2 = BitConverter.ToSingle(p, 9) : a2 = BitConverter.ToSingle(p, 13)
        End If
        ' Reply: 1, both points, the current temperature and its ADC value, XOR of all before it.
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(1))
        w.Write(t1) : w.Write(a1) : w.Write(t2) : w.Write(a2)
        w.Write(AmbientTemp)
        w.Write(CSng(If(t2 <> t1, a1 + (AmbientTemp - t1) * (a2 - a1) / (t2 - t1), a1)))
        Return WithXor(ms.ToArray())
    End Function

    Private Shared Function WithXor(b() As Byte) As Byte()
        Dim r(b.Length) As Byte
        Dim x As Byte = 0
        For i As Integer = 0 To b.Length - 1
            r(i) = b(i)
            x = x Xor b(i)
        Next
        r(b.Length) = x
        Return r
    End Function

    Private Function CalibDateReply(data() As Byte) As Byte()
        ' Write: 1, device, year (2), month, day, hour, minute, second, XOR. Read: 1, device.
        Dim device As Byte = If(data.Length > 1, data(1), CByte(MeterType.GasAnalyser))
        If data.Length >= 10 Then
            Dim x As Byte = 0
            For i As Integer = 0 To 8
                x = x Xor data(i)
            Next
            If x <> data(9) Then Return Nak(GAReturnCode.RC_CRC_ERROR)
            Try
                Dim d As New DateTime(data(2) Or (CInt(data(3)) << 8), data(4), data(5), data(6), data(7), data(8))
                If device = MeterType.SmokeMeter Then SmokeCalibDate = d Else GasCalibDate = d
            Catch ex As Exception
                Return Nak(GAReturnCode.RC_ERROR)
            End Try
        End If
        Dim c As DateTime = If(device = MeterType.SmokeMeter, SmokeCalibDate, GasCalibDate)
        Return WithXor(New Byte() {1, device, CByte(c.Year And &HFF), CByte(c.Year >> 8), CByte(c.Month), CByte(c.Day), CByte(c.Hour), CByte(c.Minute), CByte(c.Second)})
    End Function

    Private Function CountReply(n As Integer) As Byte()
        Return New Byte() {1, CByte(n And &HFF), CByte((n >> 8) And &HFF), CByte((n >> 16) And &HFF), CByte((n >> 24) And &HFF)}
    End Function

    Private Function TextReply(s As String) As Byte()
        Dim b() As Byte = Text1252(If(s, ""))
        Dim r(b.Length + 1) As Byte
        r(0) = 1
        Array.Copy(b, 0, r, 1, b.Length)
        Return r
    End Function

    Private Shared Function Text1252(s As String) As Byte()
        Return System.Text.Encoding.GetEncoding(1252).GetBytes(s)
    End Function

    ''' <summary>
    ''' Text from index p up to the first zero byte or the end.
    ''' </summary>
    Private Shared Function ZeroText(data() As Byte, p As Integer) As String
        Dim e As Integer = p
        While e < data.Length AndAlso data(e) <> 0
            e += 1
        End While
        If e <= p Then Return ""
        Return System.Text.Encoding.GetEncoding(1252).GetString(data, p, e - p)
    End Function

    ''' <summary>
    ''' A length byte that counts the trailing zero, then the text; p moves past it.
    ''' </summary>
    Private Shared Function LenText(data() As Byte, ByRef p As Integer) As String
        If p >= data.Length Then Return ""
        Dim n As Integer = data(p)
        p += 1
        Dim s As String = ZeroText(data, p)
        If s.Length > n Then s = s.Substring(0, n)
        p += n
        Return s
    End Function

    Private Shared Sub PutFixedText(buf() As Byte, index As Integer, s As String, width As Integer)
        Dim b() As Byte = Text1252(If(s, ""))
        Array.Copy(b, 0, buf, index, Math.Min(b.Length, width))
    End Sub

    Private Function DeviceTime() As DateTime
        Return DateTime.Now + ClockOffset
    End Function

#End Region

#Region "Readings"

    ''' <summary>
    ''' The gases the bench sees: ambient air on the fresh-air port, the calibration gas on its port,
    ''' the exhaust on the probe. Order: CO, CO2, O2, HC, NOx.
    ''' </summary>
    Private Function BenchGases() As Single()
        If Proc = PROC_ZERO OrElse Inlet = GasInletType.FreshAir Then
            Return New Single() {0, 0.04F, 20.9F, ZeroAirHc, 0}
        End If
        If Proc = PROC_HC Then Return New Single() {0, 0.04F, 20.9F, HcResidue, 0}
        If Inlet = GasInletType.CalibrationGas Then Return New Single() {CalGasCo, CalGasCo2, 0, CalGasHc * Pef, 0}
        Return New Single() {Co, Co2, O2, Hc, NOx}
    End Function

    ''' <summary>
    ''' Brettschneider lambda from CO, CO2, O2 (% vol) and HC (ppm hexane), with the H/C and O/C
    ''' ratios of the fuel set. Air (no CO or CO2) gives the bench's top value 9.999.
    ''' </summary>
    Private Function Lambda() As Single
        If LambdaOverride > 0 Then Return LambdaOverride
        Dim g() As Single = BenchGases()
        Dim c As Double = g(0), c2 As Double = g(1), o As Double = g(2), h As Double = g(3) / 10000.0
        Dim hcv As Double = 1.7261, ocv As Double = 0.0176
        Select Case FuelType
            Case GTFuelType.LPG : hcv = 2.525 : ocv = 0
            Case GTFuelType.CNG : hcv = 4.0 : ocv = 0
        End Select
        If c2 + c < 0.1 Then Return 9.999F
        Dim num As Double = c2 + c / 2 + o + (hcv / 4 * 3.5 / (3.5 + c / c2) - ocv / 2) * (c2 + c)
        Dim den As Double = (1 + hcv / 4 - ocv / 2) * (c2 + c + 6 * h)
        Return CSng(Math.Min(num / den, 9.999))
    End Function

    Private Function StoichAfr() As Single
        Select Case FuelType
            Case GTFuelType.LPG : Return 15.5F
            Case GTFuelType.CNG : Return 17.2F
            Case GTFuelType.DIESEL : Return 14.5F
        End Select
        Return 14.7F
    End Function

    ''' <summary>
    ''' 1, then 18 Singles: CO, CO2, O2, HC, NOx, lambda, PEF, RPM, oil, detector temperature,
    ''' ambient temperature, gas pressure, vacuum pressure, O2 cell voltage, warm-up left, AFR and
    ''' the two smoke values.
    ''' </summary>
    Private Function GasBenchData() As Byte()
        Dim g() As Single = BenchGases()
        Dim lam As Single = Lambda()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(1))
        For Each v As Single In New Single() {g(0), g(1), g(2), g(3), g(4), lam, Pef, Rpm, OilTemp,
                                             DetectorTemp, AmbientTemp, AmbientPressure, VacuumPressure,
                                             g(2) * 0.0025F, Math.Max(WarmUpSeconds, 0), Math.Min(lam * StoichAfr(), 99.9F),
                                             SmokeOpacity, SmokeOpacity2}
            w.Write(v)
        Next
        Return ms.ToArray()
    End Function

    Private Function GasBenchStatus() As Byte()
        Dim r(35) As Byte
        Dim zeroProgress As Byte = 100
        If Proc = PROC_ZERO Then zeroProgress = CByte(Math.Min(99, (DateTime.Now - PhaseStart).TotalSeconds * 10))
        r(0) = 1
        r(1) = zeroProgress
        r(2) = 0                                                   ' zero required
        r(3) = CByte(If(WarmUpSeconds > 0, Math.Max(0, 100 - WarmUpSeconds), 100))
        r(5) = If(CalibExpired(), CByte(1), CByte(0))               ' calibration required
        r(17) = If(PumpOn, CByte(1), CByte(0))                      ' pump 1
        r(19) = If(Inlet <> GasInletType.FreshAir, CByte(1), CByte(0))      ' solenoid 1
        r(20) = If(Inlet = GasInletType.CalibrationGas, CByte(1), CByte(0)) ' solenoid 2
        r(21) = If(VacuumPressure <= LEAK_SEALED_PRESSURE, CByte(1), CByte(0)) ' vacuum switch
        r(29) = 100                                                ' initial zero progress
        r(30) = 1                                                  ' new gas data
        r(31) = 1                                                  ' new RPM data
        r(35) = If(SmokeMeterConnected, CByte(0), CByte(1))        ' smoke meter disconnected
        Return r
    End Function

    Private Function CalibExpired() As Boolean
        Return DeviceTime() > GasCalibDate.AddMonths(GasCalibPeriod)
    End Function

#End Region

#Region "Status and procedures"

    ''' <summary>
    ''' Moves pressures, warm-up and any running procedure on to the present time.
    ''' </summary>
    Private Sub Update()
        Dim now As DateTime = DateTime.Now
        Dim dt As Double = Math.Max(0, (now - LastUpdate).TotalSeconds)
        LastUpdate = now
        If WarmUpSeconds > 0 Then WarmUpSeconds = CSng(Math.Max(0, WarmUpSeconds - dt))

        ' The pump pulls a sealed probe line towards PumpVacuum; leakage lets air in at LeakRate. An
        ' open line settles at ambient, a little below it while the pump draws.
        Dim sealed As Boolean = ProbeSealed AndAlso Inlet = GasInletType.ExhaustGas
        If sealed Then
            If PumpOn Then VacuumPressure += CSng((PumpVacuum - VacuumPressure) * (1 - Math.Exp(-dt / 0.8)))
            VacuumPressure += CSng(LeakRate * dt)
        Else
            Dim target As Single = AmbientPressure - If(PumpOn, 40, 0)
            VacuumPressure += CSng((target - VacuumPressure) * (1 - Math.Exp(-dt / 0.3)))
        End If
        If VacuumPressure > AmbientPressure Then VacuumPressure = AmbientPressure

        Dim secs As Double = (now - PhaseStart).TotalSeconds
        Select Case Proc
            Case PROC_LEAK
                If ProcPhase = 0 Then
                    ' Wait up to 30 s for the stopper to let the pump pull the line down.
                    If VacuumPressure <= LEAK_SEALED_PRESSURE Then
                        PumpOn = False
                        LeakStartPressure = VacuumPressure
                        NextPhase("Keep sampling probe shut")
                    ElseIf secs > 30 Then
                        LeakFailed = True
                        EndProc("Leak test failed")
                    Else
                        SetCountdown(30 - secs)
                    End If
                ElseIf VacuumPressure > LeakStartPressure + LEAK_MAX_RISE Then
                    LeakFailed = True
                    EndProc("Leak test failed")
                ElseIf secs >= 10 Then
                    LeakFailed = False
                    EndProc("Leak test passed")
                Else
                    SetCountdown(10 - secs)
                End If
            Case PROC_ZERO
                If secs >= 10 Then
                    ZeroFailed = ZeroAirHc >= HC_LIMIT
                    EndProc(If(ZeroFailed, "Zero failed", "Zero complete"))
                Else
                    SetCountdown(10 - secs)
                End If
            Case PROC_HC
                If secs >= 10 Then
                    HcFailed = HcResidue >= HC_LIMIT
                    EndProc(If(HcFailed, "HC residue test failed", "HC residue test passed"))
                Else
                    SetCountdown(10 - secs)
                End If
            Case PROC_TEST
                ' Step 1 fast idle, step 2 natural idle, 10 s each; a sample is taken at the end of each.
                If secs >= 10 Then
                    If TestSeq = 1 Then
                        FastIdleSample = Sample()
                        TestSeq = 2
                        NextPhase("Return engine to normal idle")
                    Else
                        IdleSample = Sample()
                        StoreTest(False)
                        EndProc(If(TestPassed, "Test passed", "Test failed"))
                    End If
                Else
                    SetCountdown(10 - secs)
                End If
        End Select
    End Sub

    Private Function StartProc(which As Integer) As Byte()
        If Proc <> PROC_NONE Then Return Nak(GAReturnCode.RC_GASBENCH_BUSY)
        ProcSavedPump = PumpOn
        ProcSavedInlet = Inlet
        Proc = which
        ProcPhase = -1
        Select Case which
            Case PROC_LEAK
                PumpOn = True
                Inlet = GasInletType.ExhaustGas
                NextPhase("Plug leak-check stopper onto gas sampling probe")
            Case PROC_ZERO
                NextPhase("Zeroing")
            Case PROC_HC
                PumpOn = True
                NextPhase("Remove sampling probe from exhaust")
            Case PROC_TEST
                PumpOn = True
                Inlet = GasInletType.ExhaustGas
                TestComplete = False
                TestPassed = False
                TestSeq = 1
                TestStart = DateTime.Now
                InitSample = Sample()
                FastIdleSample = Nothing
                IdleSample = Nothing
                NextPhase("Raise engine speed to 2500 - 3000 rpm")
        End Select
        Return Ack()
    End Function

    Private Sub NextPhase(text As String)
        ProcPhase += 1
        PhaseStart = DateTime.Now
        SetInstruction(text, "")
    End Sub

    Private Sub EndProc(text As String)
        If Proc = PROC_TEST Then
            TestSeq = 0
        Else
            PumpOn = ProcSavedPump
            Inlet = ProcSavedInlet
        End If
        Proc = PROC_NONE
        SetInstruction(text, "")
    End Sub

    Private Sub SetCountdown(secondsLeft As Double)
        Dim s As String = CInt(Math.Ceiling(Math.Max(0, secondsLeft))).ToString()
        If s <> Countdown Then SetInstruction(Instruction, s)
    End Sub

    Private Sub SetInstruction(text As String, count As String)
        Instruction = text
        Countdown = count
        InstructionId = CByte((InstructionId + 1) And &HFF)
    End Sub

    ''' <summary>
    ''' 1, status word bits 0-15, error word bits 0-15, test step, instruction-changed flag, status
    ''' bits 16-31, error bits 16-31. The flag is set while the program's last instruction id (sent
    ''' in the poll) differs from the current one, so it fetches the new text.
    ''' </summary>
    Private Function StatusReply(hostInstructionId As Byte) As Byte()
        Dim st As UInt32 = 0
        If WarmUpSeconds > 0 Then st = st Or GasStatusCode.WARMUP
        If Proc = PROC_LEAK Then st = st Or GasStatusCode.LEAKTEST
        If Proc = PROC_ZERO Then st = st Or GasStatusCode.ZEROTEST
        If Proc = PROC_HC Then st = st Or GasStatusCode.HCTEST
        If Proc = PROC_TEST Then st = st Or GasStatusCode.TEST_RUNNING
        If TestComplete Then st = st Or GasStatusCode.TEST_COMPLETE
        If TestPassed Then st = st Or GasStatusCode.TEST_PASSED
        If PumpOn Then st = st Or GasStatusCode.PUMP
        If Not OnBattery Then st = st Or GasStatusCode.POWERMODE  ' set on mains power
        If SmokeMeterConnected Then st = st Or GasStatusCode.SMOKEMETER_CONNECTED
        If Obd2Connected Then st = st Or GasStatusCode.OBD2_CONNECTED
        Dim er As UInt32 = ExtraErrors
        If CalibExpired() Then er = er Or GasErrorCode.CALEXPIRED
        If LeakFailed Then er = er Or GasErrorCode.LEAKTEST
        If HcFailed Then er = er Or GasErrorCode.HCTEST
        If ZeroFailed Then er = er Or GasErrorCode.ZEROTEST
        Return New Byte() {1, CByte(st And &HFF), CByte((st >> 8) And &HFF), CByte(er And &HFF), CByte((er >> 8) And &HFF),
                           CByte(TestSeq And &HFF), CByte(TestSeq >> 8), If(hostInstructionId <> InstructionId, CByte(1), CByte(0)),
                           CByte((st >> 16) And &HFF), CByte((st >> 24) And &HFF), CByte((er >> 16) And &HFF), CByte((er >> 24) And &HFF)}
    End Function

    ''' <summary>
    ''' Takes the calibration-gas readings and the reference values sent (1, then CO, CO2 and HC as
    ''' five characters and a zero each) into the gas certificate; from then on the bench reads the
    ''' calibration gas at the reference values.
    ''' </summary>
    Private Function RunCalibration(data() As Byte) As Byte()
        If Proc <> PROC_NONE Then Return Nak(GAReturnCode.RC_GASBENCH_BUSY)
        Dim refCo, refCo2, refHc As Single
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If data.Length < 19 OrElse
           Not Single.TryParse(ZeroText(data, 1), Globalization.NumberStyles.Float, inv, refCo) OrElse
           Not Single.TryParse(ZeroText(data, 7), Globalization.NumberStyles.Float, inv, refCo2) OrElse
           Not Single.TryParse(ZeroText(data, 13), Globalization.NumberStyles.Float, inv, refHc) Then
            Return Nak(GAReturnCode.RC_ERROR)
        End If
        CertBefore = New Single() {CalGasCo, CalGasCo2, CalGasHc, 0, 0, Pef}
        CertRef = New Single() {refCo, refCo2, refHc, 0, 0, Pef}
        CalGasCo = refCo : CalGasCo2 = refCo2 : CalGasHc = refHc
        CertAfter = New Single() {refCo, refCo2, refHc, 0, 0, Pef}
        GasCalibDate = DeviceTime()
        Return New Byte() {1, COMMAND_ACCEPTED}
    End Function

#End Region

#Region "Certificates"

    ' Certificate values: CO, CO2, HC, O2, NOx, PEF.
    Private CertRef() As Single = {3.5F, 14.0F, 2000, 0, 0, 0.52F}
    Private CertBefore() As Single = {3.46F, 13.9F, 1985, 0.1F, 0, 0.52F}
    Private CertAfter() As Single = {3.5F, 14.0F, 2000, 0, 0, 0.52F}

    Private Shared Sub WriteDate(w As BinaryWriter, d As DateTime, withTime As Boolean)
        w.Write(CUShort(d.Year))
        w.Write(CByte(d.Month))
        w.Write(CByte(d.Day))
        If withTime Then
            w.Write(CByte(d.Hour)) : w.Write(CByte(d.Minute)) : w.Write(CByte(d.Second))
        End If
    End Sub

    Private Shared Sub WriteNum(w As BinaryWriter, v As Single, fmt As String)
        Dim b(9) As Byte
        PutFixedText(b, 0, v.ToString(fmt, Globalization.CultureInfo.InvariantCulture), 10)
        w.Write(b)
    End Sub

    ''' <summary>
    ''' Gas calibration certificate (GET_INFO 1, 1): 1, daylight saving, calibration date and time,
    ''' expiry date, model, then reference, before and after values as 10-character texts, result,
    ''' sensor install dates and counts, temperature calibration, and the PEF extension.
    ''' </summary>
    Private Function GasCertificate() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(1)) : w.Write(CByte(0))
        WriteDate(w, GasCalibDate, True)
        WriteDate(w, GasCalibDate.AddMonths(GasCalibPeriod), False)
        w.Write(CByte(ModelType))
        WriteNum(w, CertRef(0), "0.00") : WriteNum(w, CertRef(1), "0.00") : WriteNum(w, CertRef(2), "0")
        For Each v() As Single In New Single()() {CertBefore, CertAfter}
            WriteNum(w, v(0), "0.00") : WriteNum(w, v(1), "0.00") : WriteNum(w, v(2), "0")
            WriteNum(w, v(3), "0.00") : WriteNum(w, v(4), "0")
        Next
        Dim pass As Boolean = True
        For i As Integer = 0 To 2
            If Math.Abs(CertAfter(i) - CertRef(i)) > CertRef(i) * 0.03 Then pass = False
        Next
        w.Write(CUShort(If(pass, GasCalibResult.Pass, GasCalibResult.Failed)))
        WriteDate(w, GasCalibDate.AddYears(-1), False) : w.Write(CUShort(1))   ' O2 sensor
        WriteDate(w, GasCalibDate.AddYears(-1), False) : w.Write(CUShort(1))   ' NOx sensor
        WriteDate(w, GasCalibDate, False)                                       ' temperature calibration
        w.Write(CUShort(1000)) : w.Write(CUShort(3000)) : w.Write(CUShort(0)) : w.Write(CUShort(500))
        w.Write(CUShort(&H5218))
        w.Write(CertRef(5)) : w.Write(CertBefore(5)) : w.Write(CertAfter(5))
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Smoke calibration certificate (GET_INFO 1, 2), version 2: dates, name, model, version and
    ''' serial texts, region, serial number, then the 30-byte header from signature 29800, the result
    ''' and three points (reference, measured, corrected opacity).
    ''' </summary>
    Private Function SmokeCertificate() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(2)) : w.Write(CByte(0))
        WriteDate(w, SmokeCalibDate, True)
        WriteDate(w, SmokeCalibDate.AddMonths(SmokeCalibPeriod), False)
        For Each s As String In New String() {"Smoke Meter", "Simulator", "1.00", "1"}
            w.Write(Text1252(s)) : w.Write(CByte(0))
        Next
        w.Write(CByte(RegionCode))
        w.Write(1I)
        Dim header(29) As Byte
        header(0) = CByte(29800 And &HFF) : header(1) = CByte(29800 >> 8)
        header(2) = 3                                       ' points
        PutFixedText(header, 11, "SB00001", 7)
        header(18) = 100 : header(19) = CByte(AmbientTemp) : header(20) = 40 : header(21) = 80 : header(22) = 40
        w.Write(header)
        w.Write(CUShort(GasCalibResult.Pass))
        w.Write(0.0F) : w.Write(0.1F) : w.Write(0.0F)
        w.Write(CByte(3))
        w.Write(50.0F) : w.Write(50.4F) : w.Write(50.0F)
        w.Write(80.0F) : w.Write(79.7F) : w.Write(80.0F)
        Return ms.ToArray()
    End Function

#End Region

#Region "Stored tests"

    ' Readings at one moment: CO, CO2, O2, HC, NOx, lambda, AFR, RPM, oil, PEF.
    Private Function Sample() As Single()
        Dim g() As Single = BenchGases()
        Dim lam As Single = Lambda()
        Return New Single() {g(0), g(1), g(2), g(3), g(4), lam, lam * StoichAfr(), Rpm, OilTemp, Pef}
    End Function

    ''' <summary>
    ''' Keeps the test just run (or aborted) as a version 3 record, the layout ConvertDetailedTestBytes
    ''' reads. Limits: catalyst procedure fast idle 2500-3000 rpm, CO 0.2 %, HC 200 ppm, lambda
    ''' 0.97-1.03, natural idle 450-1500 rpm, CO 0.3 %; other procedures natural idle CO 3.5 %, HC 1200 ppm.
    ''' </summary>
    Private Sub StoreTest(aborted As Boolean)
        Dim p() As Byte = If(TestParams, New Byte() {})
        Dim pb As Func(Of Integer, Byte) = Function(i) If(i < p.Length, p(i), CByte(0))
        Dim texts As New List(Of String)
        Dim pos As Integer = 7
        For i As Integer = 0 To 8
            Dim s As String = ZeroText(p, Math.Min(pos, p.Length))
            texts.Add(s)
            pos += Text1252(s).Length + 1
        Next
        Dim catalyst As Boolean = pb(2) = GTProcedure.Catalyst
        ' Limits (min, max) for RPM, CO, HC, lambda; -1000 where there is none.
        Dim fi() As Single = If(catalyst, New Single() {2500, 3000, -1000, 0.2F, -1000, 200, 0.97F, 1.03F},
                                          New Single() {-1000, -1000, -1000, -1000, -1000, -1000, -1000, -1000})
        Dim ni() As Single = If(catalyst, New Single() {450, 1500, -1000, 0.3F, -1000, -1000, -1000, -1000},
                                          New Single() {450, 1500, -1000, 3.5F, -1000, 1200, -1000, -1000})
        Dim fiRes() As Byte = Judge(FastIdleSample, fi)
        Dim niRes() As Byte = Judge(IdleSample, ni)
        Dim passed As Boolean = Not aborted AndAlso fiRes(0) <> GTResult.FAIL AndAlso niRes(0) <> GTResult.FAIL
        TestComplete = Not aborted
        TestPassed = passed
        TotalTestsEver += 1

        Dim now As DateTime = DeviceTime()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(CUShort(3))
        w.Write(CUInt(TotalTestsEver))
        WriteText(w, "", 16)
        WriteText(w, texts(0), 32)                          ' examiner
        WriteText(w, StationName, 30) : WriteText(w, StationAddress, 50) : WriteText(w, StationNumber, 11)
        Dim serial As UInteger
        UInteger.TryParse(New String(SerialNo.Where(Function(ch) Char.IsDigit(ch)).ToArray()), serial)
        w.Write(serial)
        w.Write(CByte(ModelType))
        w.Write(CByte(If(aborted, GTTestStatus.ABORT, GTTestStatus.COMPLETE)))
        w.Write(pb(1)) : w.Write(pb(2)) : w.Write(pb(3))    ' method, procedure, year division
        w.Write(Setting(GasCommand.REMOTE_CMD_RPM_SETCHANNEL, New Byte() {1, CByte(GTRpmType.InductivePickup)})(1))
        w.Write(CByte(GTIdleSpeedCheck.NORMAL))
        w.Write(CByte(GTSmokeType.UNDEF))
        w.Write(CByte(GTTempCheckType.SENSOR))
        w.Write(CByte(0))
        w.Write(CUInt((DateTime.Now - TestStart).TotalSeconds))
        For Each d As DateTime In New DateTime() {now, GasCalibDate}
            ' Day, month, year, then hour, minute, second.
            w.Write(CByte(d.Day)) : w.Write(CByte(d.Month)) : w.Write(CUShort(d.Year))
            w.Write(CByte(d.Hour)) : w.Write(CByte(d.Minute)) : w.Write(CByte(d.Second))
        Next
        ' Customer, registration, VIN, make, model, series.
        For Each s As String In New String() {texts(1), texts(2), texts(3), texts(4), texts(5), ""}
            WriteText(w, s, 32)
        Next
        Dim n As Single
        Single.TryParse(texts(6), n) : w.Write(CShort(n))   ' year
        Single.TryParse(texts(7), n) : w.Write(CInt(n))     ' odometer
        w.Write(pb(4)) : w.Write(pb(5)) : w.Write(pb(6))    ' fuel, cylinders, strokes
        Single.TryParse(texts(8), n) : w.Write(n)           ' engine size
        If aborted Then
            w.Write(CByte(GTResult.ABORT))
        Else
            w.Write(CByte(If(passed, GTResult.PASS, GTResult.FAIL)))
        End If
        w.Write(CByte(GTResult.UNKNOWN))                    ' smoke level
        w.Write(niRes(1))                                   ' idle speed
        w.Write(niRes)
        w.Write(fiRes)
        w.Write(New Byte() {GTResult.UNKNOWN, GTResult.UNKNOWN, GTResult.UNKNOWN, GTResult.UNKNOWN, GTResult.UNKNOWN})
        For Each s() As Single In New Single()() {InitSample, IdleSample, FastIdleSample, Nothing, If(IdleSample, FastIdleSample)}
            For i As Integer = 0 To 9
                w.Write(If(s Is Nothing, 0.0F, s(i)))
            Next
            w.Write(0.0F)
            w.Write(If(s Is Nothing, CByte(0), CByte(1)))
        Next
        For Each l() As Single In New Single()() {ni, fi}
            w.Write(-1000.0F) : w.Write(-1000.0F)           ' oil
            w.Write(l(0)) : w.Write(l(1))                   ' RPM
            w.Write(l(2)) : w.Write(l(3))                   ' CO
            w.Write(-1000.0F) : w.Write(-1000.0F)           ' CO2
            w.Write(-1000.0F) : w.Write(-1000.0F)           ' O2
            w.Write(l(4)) : w.Write(l(5))                   ' HC
            w.Write(-1000.0F) : w.Write(-1000.0F)           ' NOx
            w.Write(l(6)) : w.Write(l(7))                   ' lambda
            w.Write(-1000.0F) : w.Write(-1000.0F)           ' smoke
        Next
        StoredTests.Add(ms.ToArray())
        SelectedTest = StoredTests.Count - 1
    End Sub

    ''' <summary>
    ''' Results for one speed: overall, RPM, CO, HC, lambda, each PASS or FAIL against its limits
    ''' (min, max pairs for RPM, CO, HC, lambda), UNKNOWN where it has none or no sample was taken.
    ''' </summary>
    Private Shared Function Judge(s() As Single, lim() As Single) As Byte()
        Dim r() As Byte = {GTResult.UNKNOWN, GTResult.UNKNOWN, GTResult.UNKNOWN, GTResult.UNKNOWN, GTResult.UNKNOWN}
        If s Is Nothing Then Return r
        Dim idx() As Integer = {7, 0, 3, 5}                 ' RPM, CO, HC, lambda in a sample
        Dim any As Boolean = False, fail As Boolean = False
        For k As Integer = 0 To 3
            Dim mn As Single = lim(k * 2), mx As Single = lim(k * 2 + 1)
            If mn = -1000 AndAlso mx = -1000 Then Continue For
            Dim ok As Boolean = (mn = -1000 OrElse s(idx(k)) >= mn) AndAlso (mx = -1000 OrElse s(idx(k)) <= mx)
            r(k + 1) = If(ok, GTResult.PASS, GTResult.FAIL)
            any = True
            If Not ok Then fail = True
        Next
        If any Then r(0) = If(fail, GTResult.FAIL, GTResult.PASS)
        Return r
    End Function

    Private Shared Sub WriteText(w As BinaryWriter, s As String, width As Integer)
        Dim b(width - 1) As Byte
        PutFixedText(b, 0, s, width)
        w.Write(b)
    End Sub

    ''' <summary>
    ''' Block idx of the selected stored test: 1, idx, block count, start offset (2 bytes, low first),
    ''' length, then up to 200 bytes of the record.
    ''' </summary>
    Private Function TestBlock(idx As Byte) As Byte()
        If SelectedTest < 0 OrElse SelectedTest >= StoredTests.Count Then Return Nak(GAReturnCode.RC_INVALID_TEST_NO)
        Dim rec() As Byte = StoredTests(SelectedTest)
        Const BLOCK As Integer = 200
        Dim count As Integer = (rec.Length + BLOCK - 1) \ BLOCK
        If idx >= count Then Return Nak(GAReturnCode.RC_INVALID_TEST_NO)
        Dim start As Integer = idx * BLOCK
        Dim len As Integer = Math.Min(BLOCK, rec.Length - start)
        Dim r(len + 5) As Byte
        r(0) = 1 : r(1) = idx : r(2) = CByte(count)
        r(3) = CByte(start And &HFF) : r(4) = CByte(start >> 8) : r(5) = CByte(len)
        Array.Copy(rec, start, r, 6, len)
        Return r
    End Function

#End Region

End Class
