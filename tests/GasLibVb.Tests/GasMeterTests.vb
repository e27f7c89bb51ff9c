Imports System.Threading
Imports AutoGasLib
Imports Xunit

''' <summary>
''' CGasMeter talking through CComStream to the program's simulated analyser.
''' </summary>
Public Class GasMeterTests

    ''' <summary>
    ''' Opens the simulator channel and starts the meter straight after, since the stream drops the
    ''' link after about 1.2 s without incoming data. Returns once the meter has logged in and read
    ''' the gas bench once.
    ''' </summary>
    Friend Shared Function Connect(ByRef comm As CComStream) As CGasMeter
        comm = New CComStream(Nothing, 115200, Nothing, Nothing, Nothing, Nothing, Nothing, 0)
        Assert.Equal(1, comm.Open(Channels.SIMULATOR))
        Dim meter As New CGasMeter(comm, "TESTER", "")
        Dim ready As Boolean = WaitFor(Function() meter.LoginState = GALoginState.LoginOK AndAlso meter.GasData.VacuumPressure > 0, 10)
        If Not ready Then Disconnect(meter, comm)
        Assert.True(ready, "no login and gas bench data from the simulator")
        Return meter
    End Function

    Friend Shared Sub Disconnect(meter As CGasMeter, comm As CComStream)
        meter.Close()
        comm.Close()
    End Sub

    Friend Shared Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            If condition() Then Return True
            Thread.Sleep(50)
        Loop While DateTime.Now < deadline
        Return condition()
    End Function

    <Fact>
    Public Sub GasBenchDataFollowsTheAnalyser()
        Dim comm As CComStream = Nothing
        Dim meter As CGasMeter = Connect(comm)
        Try
            Dim sim As Simulator = comm.GetSimulator()
            Assert.Equal(sim.Co2, meter.GasData.Co2)
            Assert.Equal(sim.Rpm, meter.GasData.Rpm)
            Assert.Equal(sim.VacuumPressure, meter.GasData.VacuumPressure)

            sim.Co = 1.25F
            sim.Hc = 345
            Assert.True(WaitFor(Function() meter.GasData.Co = 1.25F AndAlso meter.GasData.Hc = 345, 5))
        Finally
            Disconnect(meter, comm)
        End Try
    End Sub

    ''' <summary>
    ''' Gas calibration with the values the calibrator takes from its boxes. A CO value too wide for
    ''' its five characters fails the call, and the background poll goes on afterwards.
    ''' </summary>
    <Fact>
    Public Sub GasCalibrationRunsAndAValueTooWideLeavesThePollRunning()
        Dim comm As CComStream = Nothing
        Dim meter As CGasMeter = Connect(comm)
        Try
            Assert.Equal(GasCode.Success, meter.ReqRunCalibration(3.5F, 14, 2000))
            Assert.Equal(GasCode.Failure, meter.ReqRunCalibration(100, 14, 2000))
            comm.GetSimulator().Hc = 345
            Assert.True(WaitFor(Function() meter.GasData.Hc = 345, 5), "the poll stopped")
        Finally
            Disconnect(meter, comm)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the analyser's own leak test as the program does: start it, wait for the device to clear
    ''' its leak-test status bit, then take the result from the leak-test error bit.
    ''' </summary>
    Private Shared Function DeviceLeakTestFails(leakRate As Single) As Boolean
        Dim comm As CComStream = Nothing
        Dim meter As CGasMeter = Connect(comm)
        Try
            Dim sim As Simulator = comm.GetSimulator()
            sim.ProbeSealed = True
            sim.LeakRate = leakRate
            Assert.Equal(GasCode.Success, meter.ReqPerformLeakTest())
            Assert.True(WaitFor(Function() meter.GasStatus.LeakTest, 5), "leak test never started")
            Assert.True(WaitFor(Function() Not meter.GasStatus.LeakTest, 20), "leak test never ended")
            ' The error word is stored a few statements after the status word in the same poll.
            Thread.Sleep(100)
            Return meter.GasErrors.LeakTest_Err
        Finally
            Disconnect(meter, comm)
        End Try
    End Function

    <Fact>
    Public Sub DeviceLeakTestPassesWithTheStopperFitted()
        Assert.False(DeviceLeakTestFails(2))
    End Sub

    <Fact>
    Public Sub DeviceLeakTestFailsWhenTheLineLeaks()
        Assert.True(DeviceLeakTestFails(50))
    End Sub

    ''' <summary>
    ''' An OBD request on the RS232 channel with its carrier up (a pseudo-terminal pair made by
    ''' socat; ptymodem.so preloaded) and no Bluetooth port: it is not sent, and the next request is
    ''' not refused as busy.
    ''' </summary>
    <Fact>
    Public Sub ObdRequestWithoutABluetoothPortIsNotSentAndLeavesOBDFree()
        Dim ports As String = IO.Path.Combine(IO.Path.GetTempPath(), "obd" & Guid.NewGuid().ToString("N"))
        Dim socat As Process = Process.Start("socat", "pty,raw,echo=0,link=" & ports & "-pc pty,raw,echo=0,link=" & ports & "-dev")
        Dim comm As CComStream = Nothing
        Try
            Assert.True(WaitFor(Function() IO.File.Exists(ports & "-pc"), 5))
            comm = New CComStream(ports & "-pc", 115200, Nothing, Nothing, Nothing, Nothing, Nothing, 0)
            Assert.Equal(1, comm.Open(Channels.RS232))
            Assert.True(comm.IsCarrierConnected())
            Assert.Equal("", comm.SendOBDCommand("010C"))
            Assert.False(comm.OBDSendBusy)
        Finally
            If comm IsNot Nothing Then comm.Close()
            socat.Kill()
        End Try
    End Sub

End Class
