' Stores gas test records in one binary file and reads them back. The file has an 8-byte header
' followed by fixed-length records of DB_RECLEN bytes. The record number n (from 1) maps to byte
' offset (n-1)*DB_RECLEN+8. The constructor opens or creates the file through LoadDatabase, and
' then WriteRecord appends records, ReadRecord loads them, and UpdateRecord rewrites one field in
' place. All three share a single FileStream that a BinaryReader and a BinaryWriter both wrap, so
' every seek through one moves the other. The field order in WriteRecord and in the Read helpers
' must match byte for byte.
Imports System.Drawing
Imports AutoGasLib
Imports AutoGasLib.Misc

Public Class CGasDB

   'DISPLAY ON INFO BANNER
   Const LEN_EXAMINER As Integer = 32
   ''' <summary>
   ''' Each LEN_ value is the fixed number of bytes a string field takes in a record. StrToBytes
   ''' pads or cuts every string to this width, so changing any LEN_ value shifts every later field
   ''' and changes DB_RECLEN.
   ''' </summary>
   Const LEN_MOTTESTNUMER As Integer = 16

   'TEST INFO
   Const LEN_CUSTOMER = 32 '20
   Const LEN_REGO = 32 '7
   Const LEN_REGO_STATE = 20
   Const LEN_MAKE = 32
   Const LEN_MODEL = 32
   Const LEN_SERIES = 32
   Const LEN_BODY = 32
   Const LEN_BODYCOLOR As Integer = 15
   Const LEN_VIN = 32

   'VTS INFO
   Const LEN_VTS_NAME = 30
   Const LEN_VTS_ADDRESS = 50
   Const LEN_VTS_NUMBER = 12

   ''' <summary>
   ''' Each record holds exactly this many sample slots of 57 bytes each. Shorter sample lists are
   ''' padded with blank samples, and only the newest 100 samples of longer lists are kept.
   ''' </summary>
   Public Const MAX_SAMPLES As Short = 100

   ''' <summary>
   ''' The header is this Int32 followed by the DB_VERSION Single, for 8 bytes in total, which
   ''' matches DB_HEADERLENGTH. The record offset code elsewhere uses the literal 8 for this same
   ''' value.
   ''' </summary>
   Const DB_SIGNATURE As Integer = &H839729
   Const DB_VERSION As Single = 4.0F   'changes with the file as whole!
   Const DB_HEADEROFFSET As Integer = 0
   Const DB_HEADERLENGTH As Integer = 8
   Const DB_DATAOFFSET As Integer = 8

   ''' <summary>
   ''' This is written as the first 2 bytes of every record and read back into VersionNo. ReadRecord
   ''' does not compare it against anything.
   ''' </summary>
   Const DB_REC_VERSION As UShort = 4  'changes with each record if there are changes to record

   Const PHOTO_WIDTH As Integer = 300
   Const PHOTO_HEIGHT As Integer = 200
   ''' <summary>
   ''' 300*200 pixels * 3 bytes = 180000 bytes of pixel data. Rows are 900 bytes wide, which is
   ''' already a multiple of 4, so no padding is needed. Adding the 54-byte BMP headers gives
   ''' 180054, the exact size of a 24-bit 300x200 BMP.
   ''' </summary>
   Const PHOTO_BYTES As Integer = 180054
   ''' <summary>
   ''' This is the sum of the layout written by WriteRecord, sized by the types ReadRecord reads: 66
   ''' bytes of codes, dates and results, 256 bytes of header strings, 5 bytes of meter data, 161
   ''' bytes of vehicle data, 285 bytes for five gas blocks, 144 bytes for two limit blocks, 5700
   ''' bytes of samples and 180054 bytes of photo. The total is 186671.
   ''' </summary>
   Const DB_RECLEN As Integer = 186671
   Const DEFAULT_PHOTO_LABEL As String = "(No Image Available)"

   ''' <summary>
   ''' The reader and writer both wrap this one stream, so they share a single position.
   ''' </summary>
   Dim fsDatabase As IO.FileStream
   Dim bsWriter As IO.BinaryWriter
   Dim bsReader As IO.BinaryReader
   Dim dbFileName As String
   ''' <summary>
   ''' Code page 1252 encodes one byte per character, which keeps the fixed-width string fields
   ''' exact.
   ''' </summary>
   Dim ascEncoding As System.Text.Encoding

   Public IsDatabaseConnected As Boolean
   Public IsDatabaseReadOnly As Boolean
   ''' <summary>
   ''' This counts whole records only and is the next free record number minus 1.
   ''' </summary>
   Public TotalRecords As Integer


   ''' <summary>
   ''' The database is opened immediately. Callers should check IsDatabaseConnected before using the
   ''' object, because every public read and write returns early when it is False.
   ''' </summary>
   Sub New(DataBaseFile As String)
      ascEncoding = System.Text.Encoding.GetEncoding(1252)
      dbFileName = DataBaseFile
      LoadDatabase(DataBaseFile)
   End Sub

   ''' <summary>
   ''' Each close is wrapped separately, so a failure in one does not stop the others. Clearing the
   ''' flag first makes later calls return 0.
   ''' </summary>
   Public Sub Close()
      IsDatabaseConnected = False
      If fsDatabase IsNot Nothing Then
         Try
            fsDatabase.Close()
         Catch ex As Exception
         End Try
      End If

      If bsReader IsNot Nothing Then
         Try
            bsReader.Close()
         Catch ex As Exception
         End Try
      End If

      If bsWriter IsNot Nothing Then
         Try
            bsWriter.Close()
         Catch ex As Exception
         End Try
      End If
   End Sub

   ''' <summary>
   ''' Sets IsDatabaseConnected only when the file opened and its header either was written fresh or
   ''' matched the expected signature and version. Every failure path leaves the flag False.
   ''' </summary>
   Private Sub LoadDatabase(dbFile As String)
      IsDatabaseConnected = False
      ' Everything up to and including the last backslash is treated as the folder, and that
      ' folder is created if missing. A bare file name skips this step.
      Dim idx As Integer = InStrRev(dbFile, "\")
      Dim iStep As Integer
      If idx > 0 Then
         Dim dbPath As String = dbFile.Substring(0, idx)

         If Not IO.Directory.Exists(dbPath) Then
            Try
               IO.Directory.CreateDirectory(dbPath)
            Catch ex As Exception
               DisplayErrorMsg("Error creating database file: " & vbCrLf & dbFile, ex)
               Exit Sub
            End Try
         End If
      End If

      'try to open db file
OpenDB:
      Try
         ' OpenOrCreate creates an empty file if none exists, and the length check below then
         ' writes its header.
         fsDatabase = New IO.FileStream(dbFile, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite)
         IsDatabaseReadOnly = False

      Catch exRW As Exception
         'could be database is read-only
         DisplayErrorMsg("Error opening database for write:" & Environment.NewLine &
                         "Database file is either read-only or there are insufficient privileges " +
                         "to access the filesystem. Database will opened in read-only mode, " +
                         "in which no new test results will be stored/added into the database.", exRW)
         Try
            ' When read-write access fails, the file is opened read-only. Such a file must already
            ' exist.
            fsDatabase = New IO.FileStream(dbFile, IO.FileMode.Open, IO.FileAccess.Read)
            IsDatabaseReadOnly = True

         Catch exR As Exception
            IsDatabaseConnected = False
            DisplayErrorMsg("Error opening test database: " & vbCrLf & dbFile, exR)
            Exit Sub
         End Try
      End Try

      If fsDatabase IsNot Nothing Then
         bsReader = New IO.BinaryReader(fsDatabase)
         ' bsWriter stays Nothing in read-only mode; UpdateRecord returns 0 on that.
         If Not IsDatabaseReadOnly Then bsWriter = New IO.BinaryWriter(fsDatabase)

         If bsReader.BaseStream.Length = 0 Then
            'newly created/empty database file
            If Not IsDatabaseReadOnly Then
               ' An empty writable file gets the 8-byte header, so the record count below comes
               ' out as 0.
               bsWriter.Write(DB_SIGNATURE)
               bsWriter.Write(DB_VERSION)
            End If

         Else
            'validate database file
            Dim uniqueID As Integer = bsReader.ReadInt32
            Dim version As Single = bsReader.ReadSingle


            ' A file with the wrong signature is not overwritten. It is renamed aside with a
            ' tick-count suffix, and the open is retried, which creates a fresh empty database. If
            ' the rename fails, the database stays closed.
            If uniqueID <> DB_SIGNATURE Then
               Close()
               If IO.File.Exists(dbFile) Then
                  Try
                     IO.File.Move(dbFile, dbFile & ".old_" + DateTime.Now.Ticks.ToString)
                     GoTo OpenDB
                  Catch exMove As Exception

                  End Try

               End If
               DisplayErrorMsg("The following Test Database file is in improper format!" & vbCrLf & vbCrLf & dbFileName)

               Close()
               Exit Sub

            ElseIf version <> DB_VERSION Then
               ' A version mismatch closes the database without renaming the file.
               DisplayErrorMsg("The attached test database has an invalid version number! " +
                                      "That is not supported in this current version.")
               Close()
               Exit Sub
            End If

            iStep = (fsDatabase.Length - DB_HEADERLENGTH) Mod (DB_RECLEN)
         End If

         ' Int floors the division, so a partial trailing record is not counted. For example, a
         ' length of 8+2*186671+100 gives 2 records.
         TotalRecords = Int((fsDatabase.Length - 8) / (DB_RECLEN))
         IsDatabaseConnected = True

      End If
   End Sub


   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   Public Function WriteRecord(Test As GasTestType) As Integer

      'method doesn't fire if database is not successfully connected/created when class was intialized!
      If IsDatabaseConnected = False Then Return 0

      'read-only database can not be written into
      If IsDatabaseReadOnly = True Then Return -1

      ' The write position is the end of the last whole record. Any partial trailing bytes, such
      ' as those left by a failed earlier write, get overwritten. Clamping to the stream length
      ' keeps the write from starting past the end of the file.
      Dim pos As Long = TotalRecords * DB_RECLEN + 8

      ' For smoke tests, MapSmokeDataToGasVars runs before any bytes are written.
      If Test.Method = GTMethod.SmokeTest Then Test.MapSmokeDataToGasVars()

      If pos > bsWriter.BaseStream.Length Then pos = bsWriter.BaseStream.Length
      bsWriter.BaseStream.Position = pos

      Dim bt() As Byte = {}
      With Test

         Dim yr As Short
         Dim m As Byte
         Dim d As Byte
         Dim h As Byte
         Dim mn As Byte
         Dim s As Byte

         ' Any failure from here on jumps to WriteErr, which returns -1 without counting the
         ' record. The next write then starts again at the same offset.
         On Error GoTo writeErr
         ' The order and size of every write below must match ReadRecord. The Read helpers
         ' determine the widths: for example, TestNumber is read back as an Int32, Duration as a
         ' UInt32, and Overall and IdleSpeed as single bytes.
         bsWriter.Write(DB_REC_VERSION)

         bsWriter.Write(.TestNumber)
         bsWriter.Write(CShort(.TestStatus))
         bsWriter.Write(CShort(.Method))
         bsWriter.Write(CShort(.Procedure))
         bsWriter.Write(CShort(.YearDiv))
         bsWriter.Write(CShort(.RpmSource))
         bsWriter.Write(CShort(.IdleSpeedCheck))
         bsWriter.Write(CShort(.SmokeType))
         bsWriter.Write(CShort(.TempCheckMethod))
         bsWriter.Write(CShort(.RepeatCount))
         bsWriter.Write(.Duration)
         yr = Convert.ToInt16(.TestDateTime.Year)
         m = .TestDateTime.Month
         d = .TestDateTime.Day
         h = .TestDateTime.Hour
         mn = .TestDateTime.Minute
         s = .TestDateTime.Second
         bsWriter.Write(yr)
         bsWriter.Write(m)
         bsWriter.Write(d)
         bsWriter.Write(h)
         bsWriter.Write(mn)
         bsWriter.Write(s)

         With .Results
            ' Two 4-bit levels share one byte, with SmokeLevel in the low nibble. For example,
            ' levels 3 and 2 give 3 Or (2<<4) = 0x23. ReadRecord splits the byte with the masks
            ' &HF and &HF0.
            Dim smokeLevels As Integer = CInt(.SmokeLevel) Or (CByte(.SmokeLevel2) << 4)

            smokeLevels = smokeLevels And 255
            bsWriter.Write(.Overall)
            bsWriter.Write(CByte(smokeLevels))
            bsWriter.Write(.IdleSpeed)

            ' Each result item takes 7 bytes.
            WriteResultItem(bsWriter, .Idle)
            WriteResultItem(bsWriter, .FastIdle)
            WriteResultItem(bsWriter, .FastIdle2)

         End With

         yr = .CalibrationDate.Year
         m = .CalibrationDate.Month
         d = .CalibrationDate.Day
         h = .CalibrationDate.Hour
         mn = .CalibrationDate.Minute
         s = .CalibrationDate.Second
         bsWriter.Write(yr)
         bsWriter.Write(m)
         bsWriter.Write(d)
         bsWriter.Write(h)
         bsWriter.Write(mn)
         bsWriter.Write(s)


         ' bt is reused for every field. StrToBytes replaces it with an array of exactly the
         ' requested width each time.
         StrToBytes(bt, .MotTestNumber, LEN_MOTTESTNUMER)
         bsWriter.Write(bt)


         StrToBytes(bt, .Examiner.Name, LEN_EXAMINER)
         bsWriter.Write(bt)


         With .Vehicle
            StrToBytes(bt, .customer.Name, LEN_CUSTOMER)
            bsWriter.Write(bt)

            StrToBytes(bt, .rego, LEN_REGO)
            bsWriter.Write(bt)

            StrToBytes(bt, .regoState, LEN_REGO_STATE)
            bsWriter.Write(bt)

            StrToBytes(bt, .vin, LEN_VIN)
            bsWriter.Write(bt)

         End With

         With .VtsInfo
            StrToBytes(bt, .Name, LEN_VTS_NAME)
            bsWriter.Write(bt)

            StrToBytes(bt, .Address, LEN_VTS_ADDRESS)
            bsWriter.Write(bt)

            StrToBytes(bt, .Number, LEN_VTS_NUMBER)
            bsWriter.Write(bt)

         End With


         '---------------------------------------------------------------
         bsWriter.Write(.Meter.meterSerial)
         ' The meter serial is read back as a UInt32 and the model as a single byte.
         bsWriter.Write(CByte(.Meter.meterModel))

         With .Vehicle
            ' These vehicle fields are read back as Int16, Single, Int16, Int32, Int16 and Int32
            ' in this order, for 18 bytes in total.
            bsWriter.Write(CShort(.cylinders))
            bsWriter.Write(CSng(.engineSizeCc))
            bsWriter.Write(CShort(.fuel))
            bsWriter.Write(.odometerKm)
            bsWriter.Write(CShort(.strokes))
            bsWriter.Write(.year)
            StrToBytes(bt, .body, LEN_BODY)
            bsWriter.Write(bt)
            StrToBytes(bt, .bodyColor, LEN_BODYCOLOR)
            bsWriter.Write(bt)
            StrToBytes(bt, .make, LEN_MAKE)
            bsWriter.Write(bt)
            StrToBytes(bt, .model, LEN_MODEL)
            bsWriter.Write(bt)
            StrToBytes(bt, .series, LEN_SERIES)
            bsWriter.Write(bt)
         End With
         '---------------------------------------------------------------


         WriteGasData(bsWriter, .Meas.InitData)
         ' There are five gas blocks of 57 bytes each, written in the same order ReadRecord fills
         ' them.
         WriteGasData(bsWriter, .Meas.IdleData)
         WriteGasData(bsWriter, .Meas.FastIdle1Data)
         WriteGasData(bsWriter, .Meas.FastIdle2Data)
         WriteGasData(bsWriter, .Meas.FinalData)

         ' Each limit block holds 9 minimum values followed by 9 maximum values, for 72 bytes.
         WriteGasLimitData(bsWriter, .Limits.Idle)
         WriteGasLimitData(bsWriter, .Limits.FastIdle)

         'VERSION 4 - supports only 100 samples. CONVERT THIS OBSOLETE FORMAT INTO THIS
         If .Meas.Samples Is Nothing Then
            .Meas.Samples = New List(Of GTGasData)
         End If
         ' This keeps the newest 100 samples. For example, with 130 samples the window is 30 to
         ' 129. With 40 samples, itrStart is clamped to 0, so the window is 0 to 99.
         Dim itrStart As Integer = CInt(.Meas.Samples.Count - MAX_SAMPLES)
         Dim itrEnd As Integer = .Meas.Samples.Count - 1
         Dim itr As Integer

         If itrStart < 0 Then itrStart = 0
         Dim itrMax As Integer = itrStart + MAX_SAMPLES - 1
         For itr = itrStart To itrMax
            Dim gd As GTGasData
            ' Slots past the end of the list are written as empty GTGasData, so the sample section
            ' is always 100*57 bytes.
            If itr < .Meas.Samples.Count Then
               gd = .Meas.Samples.Item(itr)
            Else
               gd = New GTGasData
            End If
            WriteGasData(bsWriter, gd)

         Next

         ' BitmapToBytes may replace .Vehicle.photo with a normalized or blank bitmap, because it
         ' takes the photo ByRef.
         BitmapToBytes(bt, .Vehicle.photo)
         ' Any encoding whose size is not exactly 180054 bytes is replaced by a zero-filled block
         ' of that size. This keeps every record at DB_RECLEN.
         If bt.Length <> PHOTO_BYTES Then
            ReDim bt(PHOTO_BYTES - 1)

         End If
         bsWriter.Write(bt, 0, bt.Length)

         ' Flushing pushes the record to the file before the count is increased.
         bsWriter.Flush()

         ' The returned count is also the record number of the record just written, because record
         ' n sits at (n-1)*DB_RECLEN+8.
         TotalRecords += 1

      End With

      Return TotalRecords

' Returns -1 after reporting the error. TotalRecords is left unchanged.
WriteErr:
      DisplayErrorMsg("Error occurred while saving gas test record.", 44883)
      LogError("WriteRecord", Test.TestNumber.ToString)


      Return -1
   End Function


   ''' <summary>
   ''' Writes 7 single-byte result fields in the order ReadResultItem reads them. On Error Resume
   ''' Next skips a failed write instead of raising the error to WriteRecord.
   ''' </summary>
   Private Sub WriteResultItem(ByRef bs As IO.BinaryWriter, ByRef result As GTResultItem)
      If bs Is Nothing Then Exit Sub
      On Error Resume Next
      bs.Write(result.Overall)
      bs.Write(result.Rpm)
      bs.Write(result.Co)
      bs.Write(result.Hc)
      bs.Write(result.Lambda)
      bs.Write(result.Nox)
      bs.Write(result.SmokeOpacity)
   End Sub


   ''' <summary>
   ''' Writes one 57-byte gas block: a 1-byte validity flag, twelve Singles and a Double timestamp,
   ''' in the order ReadGasData expects. Errors are swallowed here.
   ''' </summary>
   Private Sub WriteGasData(ByRef bs As IO.BinaryWriter, ByRef gasdata As GTGasData)
      If bs Is Nothing Then Exit Sub
      On Error Resume Next
      With gasdata
         bs.Write(.IsValid)
         bs.Write(.Afr)
         bs.Write(.Co)
         bs.Write(.Co2)
         bs.Write(.Hc)
         bs.Write(.Lambda)
         bs.Write(.Nox)
         bs.Write(.O2)
         bs.Write(.Oil)
         bs.Write(.Pef)
         bs.Write(.Rpm)
         bs.Write(.Dummy)
         bs.Write(.Opacity.val)
         bs.Write(.TimeStamp)
      End With
   End Sub


   ''' <summary>
   ''' Writes all minimum limits before all maximum limits, as 18 Singles in total. Errors are
   ''' swallowed here.
   ''' </summary>
   Private Sub WriteGasLimitData(ByRef bs As IO.BinaryWriter, ByRef gasdata As GTGasDataLimit)
      If bs Is Nothing Then Exit Sub
      On Error Resume Next
      With gasdata
         bs.Write(.Co.MinLimit)
         bs.Write(.Co2.MinLimit)
         bs.Write(.Hc.MinLimit)
         bs.Write(.Lambda.MinLimit)
         bs.Write(.Nox.MinLimit)
         bs.Write(.O2.MinLimit)
         bs.Write(.Oil.MinLimit)
         bs.Write(.Rpm.MinLimit)
         bs.Write(.SmokeOpacity.MinLimit)

         bs.Write(.Co.MaxLimit)
         bs.Write(.Co2.MaxLimit)
         bs.Write(.Hc.MaxLimit)
         bs.Write(.Lambda.MaxLimit)
         bs.Write(.Nox.MaxLimit)
         bs.Write(.O2.MaxLimit)
         bs.Write(.Oil.MaxLimit)
         bs.Write(.Rpm.MaxLimit)
         bs.Write(.SmokeOpacity.MaxLimit)
      End With
   End Sub

   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   Public Function ReadRecord(ByRef Test As GasTestType, TestNumber As Integer, Optional LoadFullRecord As Boolean = True) As Integer
      'method doesn't fire if database is not successfully connected/created when class was intialized!
      If IsDatabaseConnected = False Then Return 0

      ' Test numbers start at 1.
      If TestNumber < 1 Then Return 0
      ' Returns 0 for no record loaded, -1 after a read error, and TestNumber on success,
      ' including when the photo is unreadable.
      If bsReader Is Nothing Then Return 0

      On Error Resume Next
      ' For example, record 3 starts at 2*186671+8 = 373350. In a file holding 2 records that is
      ' exactly the length, so the range check rejects it.
      Dim pos As Integer = (TestNumber - 1) * DB_RECLEN + 8

      If pos < 0 Or pos >= fsDatabase.Length Then
         DisplayErrorMsg("Unexpected error occurred while loading test from: " & vbCrLf & dbFileName & vbCrLf & vbCrLf & "Test Number is out of range.")
         Return 0
      End If

      '------------------------------------------------------------------------
      bsReader.BaseStream.Position = pos
      ' Setting the position through bsReader also moves bsWriter, since both wrap fsDatabase.
      Dim fsStr As IO.MemoryStream = Nothing

      With Test
         ' A zero-filled or corrupt record fails at the first New Date, because month 0 is
         ' invalid, and ends up in ReadErrV4.
         On Error GoTo ReadErrV4


         .VersionNo = bsReader.ReadUInt16
         .TestNumber = bsReader.ReadInt32
         .TestStatus = bsReader.ReadInt16
         .Method = bsReader.ReadInt16
         .Procedure = bsReader.ReadInt16
         .YearDiv = bsReader.ReadInt16
         .RpmSource = bsReader.ReadInt16
         .IdleSpeedCheck = bsReader.ReadInt16
         .SmokeType = bsReader.ReadInt16
         .TempCheckMethod = bsReader.ReadInt16
         .RepeatCount = bsReader.ReadInt16
         .Duration = bsReader.ReadUInt32

         Dim yr As Integer = bsReader.ReadInt16
         Dim m As Integer = bsReader.ReadByte
         Dim d As Integer = bsReader.ReadByte
         Dim h As Integer = bsReader.ReadByte
         Dim mn As Integer = bsReader.ReadByte
         Dim s As Integer = bsReader.ReadByte
         .TestDateTime = New Date(yr, m, d, h, mn, s)

         Dim smokeLevels As Integer
         With .Results
            .Overall = bsReader.ReadByte
            ' The high nibble holds SmokeLevel2. For example, 0x23 gives SmokeLevel 3 and
            ' SmokeLevel2 2.
            smokeLevels = bsReader.ReadByte
            .SmokeLevel = smokeLevels And &HF
            .SmokeLevel2 = (smokeLevels And &HF0) >> 4

            .IdleSpeed = bsReader.ReadByte

            ReadResultItem(bsReader, .Idle)
            ReadResultItem(bsReader, .FastIdle)
            ReadResultItem(bsReader, .FastIdle2)
         End With

         yr = bsReader.ReadInt16
         m = bsReader.ReadByte
         d = bsReader.ReadByte
         h = bsReader.ReadByte
         mn = bsReader.ReadByte
         s = bsReader.ReadByte
         .CalibrationDate = New Date(yr, m, d, h, mn, s)

         .MotTestNumber = ReadString(bsReader, LEN_MOTTESTNUMER)
         .Examiner.Name = ReadString(bsReader, LEN_EXAMINER)

         With .Vehicle
            .customer.Name = ReadString(bsReader, LEN_CUSTOMER)
            .rego = ReadString(bsReader, LEN_REGO)
            .regoState = ReadString(bsReader, LEN_REGO_STATE)
            .vin = ReadString(bsReader, LEN_VIN)
         End With

         ' A partial load stops after the VIN, so the stream is left mid-record. Every read
         ' reseeks first, so the position left behind does not matter.
         If LoadFullRecord = False Then
            GoTo exitRoutine
         End If


         With .VtsInfo
            .Name = ReadString(bsReader, LEN_VTS_NAME)
            .Address = ReadString(bsReader, LEN_VTS_ADDRESS)
            .Number = ReadString(bsReader, LEN_VTS_NUMBER)
         End With
         .Meter.meterSerial = bsReader.ReadUInt32
         .Meter.meterModel = bsReader.ReadByte


         With .Vehicle
            .cylinders = bsReader.ReadInt16
            .engineSizeCc = bsReader.ReadSingle
            .fuel = bsReader.ReadInt16
            .odometerKm = bsReader.ReadInt32
            .strokes = bsReader.ReadInt16
            .year = bsReader.ReadInt32
            .body = ReadString(bsReader, LEN_BODY)
            .bodyColor = ReadString(bsReader, LEN_BODYCOLOR)
            .make = ReadString(bsReader, LEN_MAKE)
            .model = ReadString(bsReader, LEN_MODEL)
            .series = ReadString(bsReader, LEN_SERIES)
         End With
         '---------------------------------------------------------------

         ReadGasData(bsReader, .Meas.InitData)
         ReadGasData(bsReader, .Meas.IdleData)
         ReadGasData(bsReader, .Meas.FastIdle1Data)
         ReadGasData(bsReader, .Meas.FastIdle2Data)
         ReadGasData(bsReader, .Meas.FinalData)

         ' With the oil temperature sensor method, a mean of -100 or 0 is replaced by the first recorded
         ' smoke item, if there is one.
         .Meas.OilTempFinalValue = .Meas.SmokeOilTemp.MeanSmoke
         ' SmokeOilTemp is not read from the file. This uses whatever the passed-in Test already
         ' holds, combined with the TempCheckMethod just read.
         If .TempCheckMethod = GTTempCheckType.SENSOR Then
            If .Meas.OilTempFinalValue = -100 Or .Meas.OilTempFinalValue = 0 Then
               If .Meas.SmokeOilTemp.Count > 0 Then
                  Dim vals() As Single = .Meas.SmokeOilTemp.SmokeItems
                  If vals.Length > 0 Then .Meas.OilTempFinalValue = vals(0)
               End If
            End If
         End If


         ReadGasLimitData(bsReader, .Limits.Idle)
         ReadGasLimitData(bsReader, .Limits.FastIdle)

         ' The list is cleared instead of replaced when it exists, so all 100 stored slots are
         ' returned, including blank padding slots.
         If .Meas.Samples Is Nothing Then
            .Meas.Samples = New List(Of GTGasData)
         Else
            .Meas.Samples.Clear()
         End If
         Dim max As Integer = MAX_SAMPLES
         Dim iVal As Integer
         For iVal = 0 To max - 1
            Dim gd As New GTGasData
            ReadGasData(bsReader, gd)
            .Meas.Samples.Add(gd)

         Next

         'now read the photo
         Dim bt(PHOTO_BYTES - 1) As Byte
         ' An empty or zero-filled photo block fails to decode and goes to NoPhoto.
         bsReader.Read(bt, 0, PHOTO_BYTES)
         fsStr = New IO.MemoryStream(bt)
         ' From here on, errors fall to NoPhoto instead of ReadErrV4, so a bad photo does not fail
         ' the whole read.
         On Error GoTo NoPhoto
         Dim srcPhoto As New Bitmap(fsStr)
         ' A Bitmap loaded from a stream depends on that stream. Copying it first lets the source
         ' bitmap and the stream be released.
         .Vehicle.photo = New Bitmap(srcPhoto)
         srcPhoto.Dispose()
         fsStr.Close()


' A partial load jumps here, skipping everything from VtsInfo onward. The fields it skips keep
' whatever values Test already had.
exitRoutine:
      End With


      'track current position
ExitFunction:
      ' TestNumber is set from the argument, overriding the value read from the record.
      Test.TestNumber = TestNumber
      Return TestNumber


' Returns -1. Fields read before the failure stay in Test.
ReadErrV4:
      DisplayErrorMsg("Unexpected error occurred while loading test number '" & TestNumber.ToString & "' from: " & vbCrLf & dbFileName & vbCrLf)
      LogError("ReadRecord", "unknown error", dbFileName)


      Return -1

' Replaces the photo with a plain white 300x200 bitmap and still reports success.
NoPhoto:
      If fsStr IsNot Nothing Then fsStr.Close()
      With Test
         .Vehicle.photo = New Bitmap(PHOTO_WIDTH, PHOTO_HEIGHT)
         Dim g As Graphics = Graphics.FromImage(.Vehicle.photo)
         g.FillRectangle(Brushes.White, 0, 0, PHOTO_WIDTH, PHOTO_HEIGHT)
         g.Dispose()
      End With

      GoTo exitFunction
   End Function


   ''' <summary>
   ''' Reads the 7 bytes written by WriteResultItem. A failed read is skipped without reaching the
   ''' caller's handler.
   ''' </summary>
   Private Sub ReadResultItem(ByRef bs As IO.BinaryReader, ByRef result As GTResultItem)
      If bs Is Nothing Then Exit Sub
      On Error Resume Next
      result.Overall = bs.ReadByte
      result.Rpm = bs.ReadByte
      result.Co = bs.ReadByte
      result.Hc = bs.ReadByte
      result.Lambda = bs.ReadByte
      result.Nox = bs.ReadByte
      result.SmokeOpacity = bs.ReadByte
   End Sub


   ''' <summary>
   ''' Reads one 57-byte gas block in WriteGasData order. Errors are swallowed, so a short read
   ''' leaves fields unchanged instead of raising an error.
   ''' </summary>
   Private Sub ReadGasData(ByRef bs As IO.BinaryReader, ByRef gasdata As GTGasData)
      If bs Is Nothing Then Exit Sub
      On Error Resume Next
      With gasdata
         ' A fresh Opacity is assigned before val is filled in.
         .Opacity = New Opacity

         .IsValid = bs.ReadByte
         .Afr = bs.ReadSingle
         .Co = bs.ReadSingle
         .Co2 = bs.ReadSingle
         .Hc = bs.ReadSingle
         .Lambda = bs.ReadSingle
         .Nox = bs.ReadSingle
         .O2 = bs.ReadSingle
         .Oil = bs.ReadSingle
         .Pef = bs.ReadSingle
         .Rpm = bs.ReadSingle
         .Dummy = bs.ReadSingle
         .Opacity.val = bs.ReadSingle
         .TimeStamp = bs.ReadDouble

      End With
   End Sub


   ''' <summary>
   ''' Reads the 9 minimum limits and then the 9 maximum limits, mirroring WriteGasLimitData.
   ''' </summary>
   Private Sub ReadGasLimitData(ByRef bs As IO.BinaryReader, ByRef gasdata As GTGasDataLimit)
      If bs Is Nothing Then Exit Sub
      On Error Resume Next
      With gasdata
         .Co.MinLimit = bs.ReadSingle
         .Co2.MinLimit = bs.ReadSingle
         .Hc.MinLimit = bs.ReadSingle
         .Lambda.MinLimit = bs.ReadSingle
         .Nox.MinLimit = bs.ReadSingle
         .O2.MinLimit = bs.ReadSingle
         .Oil.MinLimit = bs.ReadSingle
         .Rpm.MinLimit = bs.ReadSingle
         .SmokeOpacity.MinLimit = bs.ReadSingle

         .Co.MaxLimit = bs.ReadSingle
         .Co2.MaxLimit = bs.ReadSingle
         .Hc.MaxLimit = bs.ReadSingle
         .Lambda.MaxLimit = bs.ReadSingle
         .Nox.MaxLimit = bs.ReadSingle
         .O2.MaxLimit = bs.ReadSingle
         .Oil.MaxLimit = bs.ReadSingle
         .Rpm.MaxLimit = bs.ReadSingle
         .SmokeOpacity.MaxLimit = bs.ReadSingle
      End With
   End Sub

   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   '----------------------------------------------------------------
   Public Function UpdateRecord(ByRef Test As GasTestType, TestNumber As Integer, FieldChanged As String, Value As String, TestStatus As GTTestStatus) As Integer
      'method doesn't fire if database is not successfully connected/created when class was intialized!
      If IsDatabaseConnected = False Then Return 0

      'read-only database can not be written into
      If IsDatabaseReadOnly = True Then Return -1

      ' Return values are 0 for not connected, out of range or no writer, -1 for read-only or a
      ' failed update, and TestNumber on success. On success Test holds the fields up to the VIN,
      ' like a partial ReadRecord.
      If TestNumber < 1 Then Return 0
      If bsWriter Is Nothing Then Return 0

      On Error Resume Next
      Dim pos As Integer = (TestNumber - 1) * DB_RECLEN + 8

      If pos < 0 Or pos >= fsDatabase.Length Then
         DisplayErrorMsg("Unexpected error occurred while loading test from: " & vbCrLf & dbFileName & vbCrLf & vbCrLf & "Test Number is out of range.")
         Return 0
      End If

      '------------------------------------------------------------------------
      bsWriter.BaseStream.Position = pos
      ' TestStatus is used only when FieldChanged is "TEST_STATUS", and Value is used only when it
      ' is "VRM". Any other FieldChanged value only reads the record.
      Dim bt() As Byte = {}
      With Test
         On Error GoTo ErrHandler
         ' Skipping the 2-byte version and the 4-byte test number leaves the stream at the status
         ' field, 6 bytes into the record.
         .VersionNo = bsReader.ReadUInt16
         .TestNumber = bsReader.ReadInt32

         'UPDATE VARIABLE

         'GO BACK AND READ IT - position
         If FieldChanged = "TEST_STATUS" Then
            ' Overwrites the 2-byte status in place. Because both objects wrap the same stream,
            ' stepping back 2 bytes makes the next ReadInt16 return the new value.
            bsWriter.BaseStream.Position = bsReader.BaseStream.Position
            bsWriter.Write(CShort(TestStatus))
            bsReader.BaseStream.Position -= 2
         End If

         .TestStatus = bsReader.ReadInt16
         .Method = bsReader.ReadInt16
         .Procedure = bsReader.ReadInt16
         .YearDiv = bsReader.ReadInt16
         .RpmSource = bsReader.ReadInt16
         .IdleSpeedCheck = bsReader.ReadInt16
         .SmokeType = bsReader.ReadInt16
         .TempCheckMethod = bsReader.ReadInt16
         .RepeatCount = bsReader.ReadInt16
         .Duration = bsReader.ReadUInt32

         Dim yr As Integer = bsReader.ReadInt16
         Dim m As Integer = bsReader.ReadByte
         Dim d As Integer = bsReader.ReadByte
         Dim h As Integer = bsReader.ReadByte
         Dim mn As Integer = bsReader.ReadByte
         Dim s As Integer = bsReader.ReadByte
         .TestDateTime = New Date(yr, m, d, h, mn, s)

         Dim smokeLevels As Integer
         With .Results
            .Overall = bsReader.ReadByte
            smokeLevels = bsReader.ReadByte
            .SmokeLevel = smokeLevels And &HF
            .SmokeLevel2 = (smokeLevels And &HF0) >> 4

            .IdleSpeed = bsReader.ReadByte

            ReadResultItem(bsReader, .Idle)
            ReadResultItem(bsReader, .FastIdle)
            ReadResultItem(bsReader, .FastIdle2)
         End With

         yr = bsReader.ReadInt16
         m = bsReader.ReadByte
         d = bsReader.ReadByte
         h = bsReader.ReadByte
         mn = bsReader.ReadByte
         s = bsReader.ReadByte
         .CalibrationDate = New Date(yr, m, d, h, mn, s)

         .MotTestNumber = ReadString(bsReader, LEN_MOTTESTNUMER)
         .Examiner.Name = ReadString(bsReader, LEN_EXAMINER)

         With .Vehicle
            .customer.Name = ReadString(bsReader, LEN_CUSTOMER)

            ' The registration field follows the customer name. Value is padded or cut to 32 bytes
            ' and written over the old registration in place.
            If FieldChanged = "VRM" Then
               bsWriter.BaseStream.Position = bsReader.BaseStream.Position
               StrToBytes(bt, Value, LEN_REGO)
               bsWriter.Write(bt)
               ' Stepping back by the field width lets the following ReadString return the value
               ' just written.
               bsReader.BaseStream.Position -= LEN_REGO
            End If
            .rego = ReadString(bsReader, LEN_REGO)

            .regoState = ReadString(bsReader, LEN_REGO_STATE)
            .vin = ReadString(bsReader, LEN_VIN)
         End With
      End With


      'track current position
exitFunction:
      Test.TestNumber = TestNumber
      Return TestNumber


' Any write or read failure after the range check ends here. A write that completed before the
' failure stays in the file.
errHandler:
      DisplayErrorMsg("Unexpected error occurred while updating test number '" & TestNumber.ToString & "' from: " & vbCrLf & dbFileName & vbCrLf)
      LogError("UpdateRecord", "unknown error", dbFileName)


      Return -1
   End Function


   ''' <summary>
   ''' Encodes str in code page 1252 and then resizes the array to exactly FixedLenSize bytes,
   ''' padding with zeros or cutting. For example, "ABC" with width 7 gives 41 42 43 00 00 00 00.
   ''' Nothing becomes all zeros.
   ''' </summary>
   Public Sub StrToBytes(ByRef bytes() As Byte, str As String, FixedLenSize As Short)
      If str Is Nothing Then str = ""

      Try
         bytes = ascEncoding.GetBytes(str)
      Catch ex As Exception
         ReDim bytes(0)
      End Try
      ' ReDim Preserve truncates longer encodings, so a 40-character name in a 32-byte field keeps
      ' only its first 32 characters.
      ReDim Preserve bytes(FixedLenSize - 1)

   End Sub


   ''' <summary>
   ''' Decodes at most FixedLenSize bytes and stops at the first NUL. This undoes the zero padding
   ''' from StrToBytes, so "ABC" followed by four zeros gives "ABC".
   ''' </summary>
   Public Function BytesToStr(ByRef bytes() As Byte, FixedLenSize As Short) As String
      If bytes Is Nothing Then Return ""

      On Error Resume Next
      If bytes.Length < FixedLenSize Then FixedLenSize = bytes.Length

      Dim str As String = ascEncoding.GetString(bytes, 0, FixedLenSize)
      ' Text after an embedded NUL is also dropped.
      Dim idx As Integer = str.IndexOf(vbNullChar)
      If idx >= 0 Then
         str = str.Substring(0, idx)
      End If

      Return str
   End Function


   ''' <summary>
   ''' Always consumes the full field width from the stream. Bytes not filled by a short read stay
   ''' zero and decode as the end of the string.
   ''' </summary>
   Private Function ReadString(ByRef bs As IO.BinaryReader, stringSize As Integer) As String
      Dim bt(stringSize - 1) As Byte
      Try
         ' Returns an empty string if the read fails.
         bs.Read(bt, 0, stringSize)
      Catch ex As Exception
         Return ""
      End Try

      Return BytesToStr(bt, stringSize)

   End Function


   ''' <summary>
   ''' Encodes Photo as BMP into bytes, trimmed to the encoded length. A missing photo is replaced
   ''' by a blank one, and any other size or format is redrawn at 300 x 200 24-bit. Photo is ByRef,
   ''' so the caller sees the replacement.
   ''' </summary>
   Public Sub BitmapToBytes(ByRef bytes() As Byte, ByRef Photo As Bitmap)
      Dim memStr As IO.MemoryStream = Nothing
      Dim bytesize As Integer

DoRetry:
      ' The MemoryStream wraps this fixed array and cannot grow. It is 300001 bytes, more than the
      ' 180054 bytes a normalized photo needs.
      ReDim bytes(300000)

      If bytes Is Nothing Then
         GoTo exitFunction
      End If

      memStr = New IO.MemoryStream(bytes, True)

      ' A missing photo is replaced by GetBlankPhoto. If even that fails, bytes stay at the full
      ' buffer size, and WriteRecord then zero-fills the photo block.
      If Photo Is Nothing Then
         Photo = GetBlankPhoto()
         If Photo Is Nothing Then GoTo exitFunction
      ElseIf Photo.Width <> PHOTO_WIDTH Or Photo.Height <> PHOTO_HEIGHT Or Photo.PixelFormat <> Imaging.PixelFormat.Format24bppRgb Then
         Dim b As Bitmap
         Try
            b = New Bitmap(PHOTO_WIDTH, PHOTO_HEIGHT, Imaging.PixelFormat.Format24bppRgb)
         Catch ex As Exception

            ' If the new bitmap cannot be created, the photo is saved unchanged.
            GoTo saveData
         End Try

         Dim g As Graphics = Graphics.FromImage(b)
         Dim labelFont As New Font("Tahoma", 10, FontStyle.Bold)
         g.FillRectangle(Brushes.White, 0, 0, PHOTO_WIDTH, PHOTO_HEIGHT)
         g.DrawString(DEFAULT_PHOTO_LABEL, labelFont, Brushes.Black, 1, 1)
         ' The label is drawn first and then covered by the scaled photo, so it shows only where
         ' the photo is transparent.
         g.DrawImage(Photo, 0, 0, PHOTO_WIDTH, PHOTO_HEIGHT)
         g.Dispose()
         labelFont.Dispose()
         Photo = b.Clone
         b.Dispose()
      End If


saveData:
      Try
         ' Save errors are logged and otherwise show up as a zero stream position.
         Photo.Save(memStr, System.Drawing.Imaging.ImageFormat.Bmp)
      Catch ex As Exception
         LogError("BitmapToBytes", "SavePhotoErr")
      End Try

      ' The stream position after Save is the encoded length.
      bytesize = memStr.Position
      memStr.Close()

      ' An empty encoding discards the photo and starts over. With Photo set to Nothing, the next
      ' pass uses the blank photo.
      If bytesize = 0 Then
         'error. retry
         Try
            Photo.Dispose()
         Catch ex As Exception
         End Try

         Photo = Nothing
         GoTo DoRetry
      End If

      ' Trims the buffer to the encoded size. For a normalized photo this gives 180054 bytes.
      ReDim Preserve bytes(bytesize - 1)


exitFunction:
      If memStr IsNot Nothing Then memStr.Close()
   End Sub


   ''' <summary>
   ''' Builds a white 300x200 24-bit bitmap with the default label in the top-left corner. Returns
   ''' Nothing if the bitmap cannot be created.
   ''' </summary>
   Public Shared Function GetBlankPhoto() As Bitmap
      Dim b2 As Bitmap

      Try
         b2 = New Bitmap(PHOTO_WIDTH, PHOTO_HEIGHT, Imaging.PixelFormat.Format24bppRgb)
      Catch ex As Exception
         Return Nothing
      End Try
      Dim g As Graphics = Graphics.FromImage(b2)
      Dim labelFont As New Font("Tahoma", 10, FontStyle.Bold)
      g.FillRectangle(Brushes.White, 0, 0, PHOTO_WIDTH, PHOTO_HEIGHT)
      g.DrawString(DEFAULT_PHOTO_LABEL, labelFont, Brushes.Black, 1, 1)
      g.Dispose()
      labelFont.Dispose()
      ' The caller receives a clone, and the working bitmap is disposed.
      GetBlankPhoto = b2.Clone
      b2.Dispose()
   End Function

End Class
