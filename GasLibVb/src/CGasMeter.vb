' Holds one gas meter session that talks to the device through a CComStream: public structures for
' gas and smoke readings, calibration certificates, device and bench info, and network and station
' settings, plus private packed test status, sequence and error words. The constructor allocates
' every structure, resets test state, stores the stream and login credentials, and calls
' RunHandleProcess as its final step. Close reverses this. It raises HaltBackgroundProcess, stops
' an idle pump, sends a logout retried while the device answers Busy, then sets KillSignal, waits
' and aborts thProcessing. Events report connection loss, test progress, printing, bootloader
' activity and UI messages to subscribers.
Imports System
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports AutoGasLib

Partial Public Class CGasMeter


    Dim thProcessing As System.Threading.Thread
    Private Const GASMETER_ISDEBUG As Boolean = False

    Private Const GASTEST_CHARLEN_EXAMINER As Byte = 32
    Private Const GASTEST_CHARLEN_MOTTESTNO As Byte = 16
    Private Const GASTEST_CHARLEN_CUSTOMER As Byte = 32
    Private Const GASTEST_CHARLEN_REGO As Byte = 32
    Private Const GASTEST_CHARLEN_VIN As Byte = 32
    Private Const GASTEST_CHARLEN_MAKE As Byte = 32
    Private Const GASTEST_CHARLEN_MODEL As Byte = 32
    Private Const GASTEST_CHARLEN_SERIES As Byte = 32

    Private Const GASBENCH_DATE_LEN As Byte = 10
    Private Const GASBENCH_SERIAL_LEN As Byte = 10
    Private Const GASBENCH_VERSION_LEN As Byte = 10
    ''' <summary>
    ''' Each REMOTE_STATUS value is a distinct single bit (&amp;H1 through &amp;H40), so several can
    ''' be set in one status byte at once and each is tested on its own with And.
    ''' </summary>
    Private Const REMOTE_STATUS_ERROR As Byte = &H1
    Private Const REMOTE_STATUS_LENGTH_ERR As Byte = &H2
    Private Const REMOTE_STATUS_PARITY_ERR As Byte = &H4
    Private Const REMOTE_STATUS_TIMEOUT_ERR As Byte = &H8
    Private Const REMOTE_STATUS_CHECKSUM_ERR As Byte = &H10
    Private Const REMOTE_STATUS_TESTDATA_AVAIL As Byte = &H20
    Private Const REMOTE_STATUS_BUSY As Byte = &H40
    'Connection lost event
    Public Event ConnectionLost As ConnectionLostEventHandler
    Public Event ReconnectNeeded As ReconnectNeededEventHandler
    'Test events
    Public Event HCTestEvent As HCTestEventEventHandler
    Public Event LeakTestEvent As LeakTestEventEventHandler
    Public Event PowerModeEvent As PowerModeEventEventHandler
    Public Event PrintEvent As PrintEventEventHandler
    Public Event PumpEvent As PumpEventEventHandler
    Public Event TestErrorChange As TestErrorChangeEventHandler
    Public Event TestEvent As TestEventEventHandler
    Public Event TestResultEvent As TestResultEventEventHandler
    Public Event TestSeqChange As TestSeqChangeEventHandler
    Public Event WarmUpEvent As WarmUpEventEventHandler
    Public Event ZeroTestEvent As ZeroTestEventEventHandler

    Public Event InstructionChanged As InstructionChangedEventHandler

    Public Event BootloaderEvent As BootloaderEventEventHandler
    Public Event NewUiMessage As NewUiMessageEventHandler


    Public GasStatus As GasStatus
    Public GasErrors As GasError
    Public GasData As GasBenchDataType
    Public SmokeData As SmokeDataType
    Public GasBenchStatus As GasBenchStatusType
    Public CalibCertGas As GasCalibCert
    Public CalibCertSmoke As SmokeCalibCert
    Public LoginState As GALoginState
    Public GasDeviceInfo As GADeviceInfo
    Public GasBenchInfo As GasBenchDeviceInfo
    Public AreTestsSynchronised As Boolean
    Public HaltBackgroundProcess As Boolean = False
    Public TestStation As GTVehicleTestStation
    Public SmokeConfig As GTSmokeConfig
    Public WiFiConfig As WiFiConfig
    Public TCPIPConfig As TCPIPConfig
    Public AssignNewMAC As Boolean = False
    Public GasBoardVersion As BoardVersion
    Public GasBenchOffsetFormula As GasBenchOffsetFormulaType
    Public GasBenchOtherSettings As GasBenchOtherSettingsType
    Private m_dev_model_type As DEV_MODELTYPE = 0

    Private gasmeter_teststatus As UInt32


    Private gasmeter_testerrors As UInt32

    Private gasmeter_testseq As UInt16


    Private CommObj As CComStream
    Private communicationWorking As Boolean
    Private stopProcessing As Boolean
    Private AscEncoding As System.Text.Encoding

    Private KillSignal As Boolean
    Private BusyFlag As Boolean = False
    Private LoginUsername As String
    Private LoginPassword As String


    Public RemoteUIMsg As RemoteUiMessage
    Private PrintSequenceNo As Byte = 0
    ''' <summary>
    ''' A semaphore whose initial and maximum counts are both one admits a single holder at a time.
    ''' </summary>
    Private semaSendCommand As New System.Threading.Semaphore(1, 1)
    Private lastStatus As GasCode = &HFFFFFFE2
    Private lastLastStatus As GasCode = &HFFFFFFE2

    Public Sub New(ByRef ComObject As CComStream, ByVal username As String, ByVal password As String)
        ' With On Error Resume Next, any statement that fails is skipped and the rest of the
        ' constructor still runs, so a member may stay Nothing without an exception reaching the
        ' caller.
        On Error Resume Next
        GasData = New GasBenchDataType
        GasStatus = New GasStatus
        GasErrors = New GasError
        SmokeData = New SmokeDataType
        GasBenchStatus = New GasBenchStatusType
        CalibCertGas = New GasCalibCert
        CalibCertSmoke = New SmokeCalibCert
        GasBenchOffsetFormula = New GasBenchOffsetFormulaType
        GasBenchOtherSettings = New GasBenchOtherSettingsType
        LoginState = GALoginState.NotLoggedIn
        GasDeviceInfo = New GADeviceInfo
        GasBenchInfo = New GasBenchDeviceInfo
        TestStation = New GTVehicleTestStation
        SmokeConfig = New GTSmokeConfig
        WiFiConfig = New WiFiConfig
        TCPIPConfig = New TCPIPConfig
        GasBoardVersion = New BoardVersion
        RemoteUIMsg = New RemoteUiMessage
        ' ClearAll writes GasStatus.InstructionString and Countdown, so it has to run after
        ' GasStatus is created above.
        ClearAll()
        ' Code page 1252 is the single-byte Windows Latin encoding, so each character maps to
        ' exactly one byte.
        AscEncoding = System.Text.Encoding.GetEncoding(1252)

        CommObj = ComObject
        KillSignal = False
        BusyFlag = False
        With GasDeviceInfo
            .buildDate = ""
            .calibDate = Nothing
            .calibDueDate = Nothing
            .currDateTime = Nothing
            .manufacturer = ""
            .modelName = ""
            .productName = ""
            .serialNo = ""
            .versionNo = 0.0
        End With
        With GasBenchInfo
            .SerialNo = ""
            .VersionNo = ""
            .BuildDate = ""
        End With
        LoginUsername = username
        LoginPassword = password
        LoginState = GALoginState.NotLoggedIn
        AreTestsSynchronised = False
        communicationWorking = False
        stopProcessing = False

        ' This call comes last so that CommObj, the credentials and the cleared flags are all in
        ' place before it runs.
        RunHandleProcess()

    End Sub

    ''' <summary>
    ''' Zeroes the packed test status, sequence and error words and blanks the instruction and
    ''' countdown text. The constructor calls it, and it can be called again to reset a session.
    ''' </summary>
    Public Sub ClearAll()
        gasmeter_teststatus = 0
        gasmeter_testseq = 0
        gasmeter_testerrors = 0
        GasStatus.InstructionString = ""
        GasStatus.Countdown = ""
    End Sub

    Public Sub Close()
        Dim Result As GasCode
        Dim Packet As CComStream.GASPACKET = Nothing
        ' Raised before any command is sent and lowered again at the end of Close, so it stays set
        ' only while shutdown is in progress.
        HaltBackgroundProcess = True
        If CommObj IsNot Nothing AndAlso CommObj.IsClientConnected() Then
            ' The pump is switched off only when it was started and no test is running.
            If Not GasStatus.TestRunning And GasStatus.PumpStarted Then
                Pump = False
            End If
            Dim Retries As Integer = 0
            ' Logout is always sent at least once and is repeated only while the result is Busy,
            ' with at most three attempts. For example, Busy, Busy, Busy stops after the third
            ' send with 1 ms between tries, while any other result ends the loop at once.
            Do
                Result = SendCommand(GasCommand.REMOTE_CMD_LOGOUT, Nothing, 0, Packet)
                System.Threading.Thread.Sleep(1)
                Retries += 1
            Loop While Result = GasCode.Busy And Retries < 3
        End If
        ' KillSignal is set and then a one-second pause follows, before Abort is used as the last
        ' resort.
        KillSignal = True
        System.Threading.Thread.Sleep(1000)
        If thProcessing IsNot Nothing Then
            Try
                ' Any exception from Abort is swallowed, so Close still clears the thread
                ' reference and the halt flag.
                thProcessing.Abort()
            Catch ex As Exception
            End Try
        End If
        Try
            thProcessing = Nothing
        Catch ex As Exception
        End Try
        HaltBackgroundProcess = False
    End Sub


End Class
