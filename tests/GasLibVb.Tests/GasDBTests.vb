Imports System.Drawing
Imports System.IO
Imports AutoGasLib
Imports Xunit

''' <summary>
''' The file test database on a temporary file.
''' </summary>
Public Class GasDBTests

    Private Shared Function NewTest(number As UInteger, rego As String) As GasTestType
        Dim t As New GasTestType
        t.TestNumber = number
        t.TestStatus = GTTestStatus.COMPLETE
        t.Method = GTMethod.EuropeanVosa
        t.TestDateTime = New DateTime(2024, 5, 17, 10, 30, 15)
        t.CalibrationDate = New DateTime(2024, 1, 2, 3, 4, 5)
        t.MotTestNumber = "MOT" & number
        t.Examiner.Name = "J Smith"
        t.Vehicle.rego = rego
        t.Vehicle.make = "Ford"
        t.Vehicle.engineSizeCc = 1598
        t.Vehicle.odometerKm = 123456
        t.Results.Overall = GTResult.PASS
        t.Meas.IdleData.Co = 0.12F
        t.Meas.IdleData.Rpm = 820
        t.Limits.Idle.Co.MaxLimit = 0.3F
        Return t
    End Function

    <Fact>
    Public Sub WriteReadUpdateRoundTrip()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        Try
            Dim db As New CGasDB(file)
            Assert.True(db.IsDatabaseConnected)
            Assert.Equal(1, db.WriteRecord(NewTest(11, "AB12 CDE")))
            ' Test 2 has a 32-bit photo of the stored size, as a camera frame would be.
            Dim second As GasTestType = NewTest(12, "XY34 ZZZ")
            second.Vehicle.photo = New Bitmap(300, 200, Imaging.PixelFormat.Format32bppArgb)
            Graphics.FromImage(second.Vehicle.photo).Clear(Color.Blue)
            Assert.Equal(2, db.WriteRecord(second))

            Dim t As New GasTestType
            Assert.Equal(2, db.ReadRecord(t, 2))
            Assert.Equal("XY34 ZZZ", t.Vehicle.rego)
            Assert.Equal("MOT12", t.MotTestNumber)
            Assert.Equal(New DateTime(2024, 5, 17, 10, 30, 15), t.TestDateTime)
            Assert.Equal("Ford", t.Vehicle.make)
            Assert.Equal(1598.0F, t.Vehicle.engineSizeCc)
            Assert.Equal(123456, t.Vehicle.odometerKm)
            Assert.Equal(GTResult.PASS, t.Results.Overall)
            Assert.Equal(0.12F, t.Meas.IdleData.Co)
            Assert.Equal(0.3F, t.Limits.Idle.Co.MaxLimit)
            Assert.Equal(Color.Blue.ToArgb(), t.Vehicle.photo.GetPixel(150, 100).ToArgb())

            Assert.Equal(1, db.UpdateRecord(t, 1, "VRM", "NEW 1", GTTestStatus.COMPLETE))
            Assert.Equal(1, db.UpdateRecord(t, 1, "TEST_STATUS", "", GTTestStatus.ABORT))
            db.Close()

            ' Reopened, the file holds both tests, the first one with its changes and still whole.
            db = New CGasDB(file)
            Assert.Equal(2, db.TotalRecords)
            t = New GasTestType
            Assert.Equal(1, db.ReadRecord(t, 1))
            Assert.Equal("NEW 1", t.Vehicle.rego)
            Assert.Equal(GTTestStatus.ABORT, t.TestStatus)
            Assert.Equal("J Smith", t.Examiner.Name)
            Assert.Equal(820.0F, t.Meas.IdleData.Rpm)
            ' The photo is the last part of a record: writing test 2 must have left it alone.
            ' The blank photo is white right of its label; a BMP ends with its top row.
            Dim photo As Bitmap = t.Vehicle.photo
            For x As Integer = photo.Width \ 2 To photo.Width - 1
                Assert.True(photo.GetPixel(x, 0).ToArgb() = Color.White.ToArgb(), "writing test 2 overwrote the end of test 1")
            Next
            db.Close()
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' A text that fills its whole field is stored without a terminator; it must come back whole
    ''' and the next field must still start where it should.
    ''' </summary>
    <Fact>
    Public Sub FullWidthTextFieldsComeBackWhole()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        Try
            Dim db As New CGasDB(file)
            Dim w As GasTestType = NewTest(1, New String("R"c, 32))
            w.MotTestNumber = New String("M"c, 16)
            w.Examiner.Name = New String("E"c, 32)
            w.Vehicle.customer.Name = New String("C"c, 32)
            w.Vehicle.regoState = New String("S"c, 20)
            w.Vehicle.vin = New String("V"c, 32)
            w.VtsInfo.Name = New String("N"c, 30)
            w.VtsInfo.Address = New String("A"c, 50)
            w.VtsInfo.Number = New String("9"c, 12)
            w.Vehicle.series = New String("X"c, 32)
            Assert.Equal(1, db.WriteRecord(w))

            Dim r As New GasTestType
            Assert.Equal(1, db.ReadRecord(r, 1))
            db.Close()
            Assert.Equal(w.MotTestNumber, r.MotTestNumber)
            Assert.Equal(w.Examiner.Name, r.Examiner.Name)
            Assert.Equal(w.Vehicle.customer.Name, r.Vehicle.customer.Name)
            Assert.Equal(w.Vehicle.rego, r.Vehicle.rego)
            Assert.Equal(w.Vehicle.regoState, r.Vehicle.regoState)
            Assert.Equal(w.Vehicle.vin, r.Vehicle.vin)
            Assert.Equal(w.VtsInfo.Name, r.VtsInfo.Name)
            Assert.Equal(w.VtsInfo.Address, r.VtsInfo.Address)
            Assert.Equal(w.VtsInfo.Number, r.VtsInfo.Number)
            Assert.Equal(w.Vehicle.series, r.Vehicle.series)
            Assert.Equal(0.12F, r.Meas.IdleData.Co)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
