/*
 * Holds one vehicle emissions or smoke test as a mutable record, turns its measurements and limits
 * into pass or fail verdicts, and renders those verdicts as ListView rows, HTML tables and a
 * thermal printer slip. Write and Read move the record through an EndianStream in one fixed field
 * order behind a signature check, and SaveToFile and ReadFromFile wrap them around a little-endian
 * file. UpdateYearDiv can set Procedure and YearDiv, MapSmokeDataToGasVars fills the smoke arrays
 * and means that Calculate and the smoke reports read, Calculate sets Results, and the display
 * methods then read Results. Several report builders also write lambda and ATQ outcomes back into
 * Results and ATQResult, so building a report can change the stored verdict. Two static fields,
 * the smoothed oil temperature and the last lambda verdict text, are shared by every instance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace AutoGasLib
{
    /// <summary>
    /// All state lives in public fields that callers read and write directly. Nested objects such
    /// as Limits, Meas and Results are created once by the constructor, and Clear resets them in
    /// place rather than replacing them. A reference a caller holds to one of them therefore stays
    /// attached to this test after Clear or Read.
    /// </summary>
    public class GasTestType
    {
        //-------------------------------------- File version number
        const uint TEST_REC_SIGNATURE = 5665077;
        /// <summary>
        /// Write always emits this value straight after the signature. Read consumes the two bytes
        /// but ignores them and does not copy them into VersionNo, so a record's stored version has
        /// no effect on how the rest of it is parsed.
        /// </summary>
        const UInt16 TEST_REC_VERSION = 4;


        //-------------------------------------- Test details
        public UInt16 VersionNo;
        /// <summary>
        /// Stored in the record as a four-byte unsigned value. Several thermal slips print it as
        /// the test number.
        /// </summary>
        public UInt32 TestNumber;
        /// <summary>
        /// Clear sets this to an empty string, and Write stores it in a field LEN_MOT_TEST_NO
        /// characters wide. The EU smoke slip prints it only when it is neither null nor empty.
        /// </summary>
        public string MotTestNumber;
        /// <summary>
        /// Examiner.Name is printed as the tester on the slips. Clear resets the object in place,
        /// and Write serialises it as its own sub-record right after the MOT test number.
        /// </summary>
        public GTOperator Examiner;
        /// <summary>
        /// Clear replaces both dates with the default DateTime value. The slip header prints
        /// TestDateTime, the footer prints CalibrationDate, and SmokeCalibExpiry is derived from
        /// CalibrationDate.
        /// </summary>
        public DateTime TestDateTime;
        public DateTime CalibrationDate;
        /// <summary>
        /// Clear never resets Meter. Its meterModel decides whether NOx rows appear, which happens
        /// only for FIVEGAS, and whether the slip header says Four Gas or Five Gas. Its version and
        /// serial numbers are printed in the slip header.
        /// </summary>
        public GasTestMeter Meter;
        /// <summary>
        /// Calculate produces a PASS or FAIL overall result only when this is COMPLETE or RUNNING,
        /// and any other status gives ABORT. ABORT and ABORT_KEEP_RESULT also turn unanswered
        /// visual checks into ABORT instead of leaving them UNKNOWN.
        /// </summary>
        public GTTestStatus TestStatus;
        public GTVehicleTestStation VtsInfo;
        /// <summary>
        /// Together with Procedure, this picks the Calculate branch that sets smoke verdicts, the
        /// ListView layout, the HTML layout and the thermal slip layout.
        /// </summary>
        public GTMethod Method;
        /// <summary>
        /// UpdateYearDiv sets this from the vehicle date and fuel, and it is stored as one byte. In
        /// UK builds it also decides which fast idle runs Calculate judges: none for NonCatalyst,
        /// both for Catalyst, and only the first for any other procedure.
        /// </summary>
        public GTProcedure Procedure;
        /// <summary>
        /// Stored as one byte in the record. SmokeCorrelation adds a correlation note under the
        /// heading of the detailed smoke HTML report.
        /// </summary>
        public GTCorrelationMode correlation;
        /// <summary>
        /// Set by UpdateYearDiv alongside Procedure and carried through Write and Read. No verdict
        /// or report logic in this class branches on it.
        /// </summary>
        public GTYearDiv YearDiv;
        /// <summary>
        /// Manual, ManualPrompt and Unknown make IsRpmManual true. Only Manual and ManualPrompt
        /// make every HTML RPM row read Manual Check with Pass. Calculate also passes this value to
        /// each phase's pass or fail calculation.
        /// </summary>
        public GTRpmType RpmSource;
        /// <summary>
        /// The examiner's idle speed answer. Calculate maps NORMAL to PASS and NOT_NORMAL to FAIL
        /// in Results.IdleSpeed, and a FAIL there turns a passing idle phase into a failing one.
        /// </summary>
        public GTIdleSpeedCheck IdleSpeedCheck;
        public GTSmokeType SmokeType;
        /// <summary>
        /// SENSOR means the oil temperature was measured. Any other value makes the reports print
        /// the check method, a manual or by-passed note, or a no-temperature line instead of a
        /// measured oil row.
        /// </summary>
        public GTTempCheckType TempCheckMethod;
        /// <summary>
        /// RepeatCount is only carried through Write and Read as a single byte, and Clear does not
        /// reset it.
        /// </summary>
        public byte RepeatCount;
        public UInt32 Duration;
        public GTVehicleType Vehicle;
        /// <summary>
        /// Calculate writes the verdicts here. The combo and detailed smoke HTML builders, the
        /// smoke result lines and the AU gas slip can also overwrite fields in it while they build
        /// their output.
        /// </summary>
        public GTResultType Results;
        /// <summary>
        /// FastIdle and Idle each hold the limits for one phase. Both fast idle runs are judged
        /// against Limits.FastIdle. The smoke pass limit comes from Limits.FastIdle.Absorption and
        /// the ATQ limit from Limits.Idle.ATQ.
        /// </summary>
        public GasTestLimits Limits;
        /// <summary>
        /// Holds the per-phase readings used here (InitData, IdleData, FastIdle1Data,
        /// FastIdle2Data), the raw smoke readings, and the smoke arrays and means that
        /// MapSmokeDataToGasVars fills.
        /// </summary>
        public GasTestMeasurement Meas;
        public GTTrigger Trigger;
        /// <summary>
        /// Clear resets only odometerUnit here. smokeUnit picks the measured unit in the smoke
        /// result lines, and originalVersion decides whether the ATQ value is shown as N/A. The
        /// whole object is the last item Write serialises.
        /// </summary>
        public GasTestParam TestParam;
        public TestProcedure procedureManager;
        public MotSmokeTestParam vosaSmokeTestParam;
        /// <summary>
        /// Starts as a single space and is not reset by Clear. The combo HTML, the detailed smoke
        /// HTML and the smoke result lines overwrite it with the formatted ATQ value, for example
        /// "21.9", sometimes with a unit added or the whole text replaced by N/A.
        /// </summary>
        public string ATQNumber = " ";
        /// <summary>
        /// Starts as UNKNOWN and is neither reset by Clear nor serialised. Only the report builders
        /// set it, and the smoke result lines read it back to decide whether to force an overall
        /// FAIL.
        /// </summary>
        public GTResult ATQResult = GTResult.UNKNOWN;
        /// <summary>
        /// Static, so every GasTestType shares one smoothed oil temperature. Initialise sets it to
        /// 0, so constructing any instance, including the temporary one GenFieldValues creates,
        /// restarts the average for all of them.
        /// </summary>
        static float oilTempEma;
        /// <summary>
        /// The smoothing weight is 2 / (200 + 1), about 0.00995, so each new sample moves the
        /// average by roughly one percent of its distance from that sample.
        /// </summary>
        const uint OIL_TEMP_EMA_WINDOW = 200;
        static int oilreading;
        /// <summary>
        /// Static and shared by every instance. GenFieldValues writes the text of the latest known
        /// lambda verdict here. GenerateHtmlResultsCombo sets it to null just before each lambda
        /// row and reads it right after, so the value it sees comes from that row alone.
        /// </summary>
        public static string lambda_result;
        /// <summary>
        /// Instance copy of lambda_result that GenerateHtmlResultsCombo takes after each lambda
        /// row. It keeps the last copied text and is not reset by Clear.
        /// </summary>
        public string lambdaResult;


        /// <summary>
        /// Every new instance starts with its nested objects allocated and its fields cleared,
        /// which Read(EndianStream) relies on before it fills them.
        /// </summary>
        public GasTestType()
        {
            Initialise();
        }

        /// <summary>
        /// The nested objects must be allocated before Clear runs. Clear calls Clear on Examiner,
        /// VtsInfo, Trigger, Vehicle, Meas, Limits and Results and sets a member of TestParam, so a
        /// null member would throw NullReferenceException.
        /// </summary>
        void Initialise()
        {
            TestDateTime = new DateTime();
            CalibrationDate = new DateTime();
            Examiner = new GTOperator();
            VtsInfo = new GTVehicleTestStation();
            // Clear never resets Meter, so this fresh object is the only reset it gets.
            Meter = new GasTestMeter();
            Trigger = new GTTrigger();
            Vehicle = new GTVehicleType();
            Limits = new GasTestLimits();
            Meas = new GasTestMeasurement();
            Results = new GTResultType();
            TestParam = new GasTestParam();

            procedureManager = null;
            Clear();

            vosaSmokeTestParam = null;
            // This static reset affects every other live instance too, not only the one being
            // built.
            oilTempEma = 0;
        }
        /// <summary>
        /// Clears only the limit sets. Measurements, verdicts and test details stay as they are.
        /// </summary>
        public void ClearLimits()
        {
            Limits.Clear();
        }
        /// <summary>
        /// Resets the readings and also the three visual check answers, which count as measurement
        /// input here. Results is left untouched, so stale verdicts remain until Calculate or
        /// ClearResult runs.
        /// </summary>
        public void ClearMeasurement()
        {
            Duration = 0;
            Meas.Clear();
            IdleSpeedCheck = GTIdleSpeedCheck.UNDEF;
            SmokeType = GTSmokeType.UNDEF;
            TempCheckMethod = GTTempCheckType.UNDEF;
        }
        /// <summary>
        /// Only Results is cleared. ATQResult, ATQNumber and lambdaResult are separate fields and
        /// keep their values.
        /// </summary>
        public void ClearResult()
        {
            Results.Clear();
        }

        /// <summary>
        /// Resets test details, measurements, limits and verdicts in place. It does not touch
        /// VersionNo, Meter, RepeatCount, ATQNumber, ATQResult, lambdaResult, procedureManager,
        /// vosaSmokeTestParam, or any TestParam member other than odometerUnit.
        /// </summary>
        public void Clear()
        {
            TestNumber = 0;
            MotTestNumber = "";
            TestDateTime = new DateTime();
            CalibrationDate = new DateTime();
            Examiner.Clear();
            VtsInfo.Clear();
            TestStatus = GTTestStatus.UNKNOWN;
            Method = GTMethod.Unknown;
            YearDiv = GTYearDiv.UNDEF;
            Procedure = GTProcedure.Unknown;
            RpmSource = GTRpmType.Unknown;
            IdleSpeedCheck = GTIdleSpeedCheck.UNDEF;
            SmokeType = GTSmokeType.UNDEF;
            TempCheckMethod = GTTempCheckType.UNDEF;
            Duration = 0;
            Trigger.Clear();
            Vehicle.Clear();
            Meas.Clear();
            Limits.Clear();
            Results.Clear();
            // The odometer unit goes back to kilometres, which is also what PrintOdometer uses for
            // any unit other than MILE or HOURS.
            TestParam.odometerUnit = OdometerUnit.KM;
            this.correlation = GTCorrelationMode.None;
        }

        /// <summary>
        /// There is no try block, so an exception thrown by the stream or by a nested Write reaches
        /// the caller. Otherwise the method returns true.
        /// </summary>
        public bool Write(EndianStream stream)
        {
            // The signature and version come first, and Read rejects a record whose signature
            // differs. The field order below is the file format and must stay in step with Read.
            stream.WriteUInt32(TEST_REC_SIGNATURE);
            stream.WriteUInt16(TEST_REC_VERSION);
            
            // Scalar fields have fixed widths: four bytes here, eight for each date's ticks and
            // one for each enum below. Read walks the record using the same widths.
            stream.WriteUInt32(TestNumber);
            // The MOT test number is written as a fixed-width field of LEN_MOT_TEST_NO characters.
            stream.WriteString(MotTestNumber, LEN_MOT_TEST_NO);
            // Examiner, Meter and VtsInfo each serialise themselves. Their own Write and Read
            // methods must also stay in step for this record to parse.
            Examiner.Write(stream);
            // Dates are stored as raw DateTime ticks, so their DateTimeKind is not kept.
            stream.WriteInt64(TestDateTime.Ticks);
            stream.WriteInt64(CalibrationDate.Ticks);
            Meter.Write(stream);
            // Each enum is narrowed to a single byte, so only members whose values lie in 0 to 255
            // survive a round trip unchanged.
            stream.WriteByte((byte)TestStatus);
            VtsInfo.Write(stream);

            stream.WriteByte((byte)Method);
            stream.WriteByte((byte)Procedure);
            stream.WriteByte((byte)correlation);
            stream.WriteByte((byte)YearDiv);
            stream.WriteByte((byte)RpmSource);
            stream.WriteByte((byte)IdleSpeedCheck);
            stream.WriteByte((byte)SmokeType);
            stream.WriteByte((byte)TempCheckMethod);
            stream.WriteByte(RepeatCount);
            // Duration is written as a four-byte unsigned value. Clear and ClearMeasurement both
            // reset it to 0.
            stream.WriteUInt32(Duration);
            // Vehicle and Results come before Limits, Meas and Trigger. Read uses exactly this
            // sequence, and swapping any two calls here would make Read misinterpret every later
            // field.
            Vehicle.Write(stream);
            Results.Write(stream);

            Limits.Write(stream);
            Meas.Write(stream);
            Trigger.Write(stream);
            //-----
            TestParam.Write(stream);

            return true;
        }

        /// <summary>
        /// Fills an existing object rather than creating one. It returns false for a null test or a
        /// wrong signature, and true once every field has been read.
        /// </summary>
        static public bool Read(GasTestType test, EndianStream stream)
        {
            // A null target returns false before anything is read, so the stream position is
            // unchanged.
            if (test == null) { return false; }
            // The object is cleared before the signature check, so a record with the wrong
            // signature leaves a cleared test rather than stale data.
            test.Clear();

            UInt32 file_id = stream.ReadUInt32();
            // On a mismatch the four signature bytes have already been consumed, and the method
            // returns with the test still cleared.
            if (file_id != TEST_REC_SIGNATURE) { return false; }

            // The version is read to keep the stream position in step but is not used. Every field
            // below must be read in exactly the order and width that Write emits.
            UInt16 ver = stream.ReadUInt16();

            test.TestNumber = stream.ReadUInt32();
            test.MotTestNumber = stream.ReadString(LEN_MOT_TEST_NO);
            test.Examiner.Read(stream);
            // new DateTime(ticks) yields a value of kind Unspecified. It throws
            // ArgumentOutOfRangeException for ticks outside the DateTime range, and that exception
            // reaches the caller.
            test.TestDateTime = new DateTime(stream.ReadInt64());
            test.CalibrationDate = new DateTime(stream.ReadInt64());
            test.Meter.Read(stream);
            // Casting a byte to an enum never fails in C#, so a byte that matches no member is
            // kept as an unnamed numeric value.
            test.TestStatus = (GTTestStatus)stream.ReadByte();
            test.VtsInfo.Read(stream);

            test.Method = (GTMethod)stream.ReadByte();
            test.Procedure = (GTProcedure)stream.ReadByte();
            test.correlation = (GTCorrelationMode)stream.ReadByte();
            test.YearDiv = (GTYearDiv)stream.ReadByte();
            test.RpmSource = (GTRpmType)stream.ReadByte();
            test.IdleSpeedCheck = (GTIdleSpeedCheck)stream.ReadByte();
            test.SmokeType = (GTSmokeType)stream.ReadByte();
            test.TempCheckMethod = (GTTempCheckType)stream.ReadByte();
            test.RepeatCount = stream.ReadByte();
            test.Duration = stream.ReadUInt32();
            test.Vehicle.Read(stream);
            test.Results.Read(stream);

            test.Limits.Read(stream);
            test.Meas.Read(stream);
            test.Trigger.Read(stream);
            //-----
            test.TestParam.Read(stream);

            return true;
        }

        /// <summary>
        /// The new test is returned even when the signature does not match. In that case it is
        /// simply left cleared.
        /// </summary>
        static public GasTestType Read(EndianStream stream)
        {
            // The constructor has already cleared the new object, and Read clears it again before
            // checking the signature.
            GasTestType test = new GasTestType();
            Read(test, stream);
            return test;
        }


        //--------------------------------
        //! Save current test to file
        public bool SaveToFile(string filePath)
        {
            // The whole record is built in a 1 MiB memory buffer first, and only the bytes
            // actually written, counted by Position, go to the file.
            byte[] pucBuffer = new byte[1048576];
            // The little-endian order here must match the order ReadFromFile uses, or every
            // multi-byte field would be read back with its bytes swapped.
            EndianStream stream = new EndianStream(pucBuffer, EndianStream.ENDIANTYPE.LITTLE_ENDIAN, true);
            int iTestSize;
            // The file stays null until the open succeeds, and the close at the end checks for
            // this.
            FileStream file = null;
            bool bResult = false;

            // Open file. Don't throw exception.
            try
            {
                // OpenOrCreate writes from the start of any existing file without truncating it
                // first.
                file = new FileStream(filePath, FileMode.OpenOrCreate, FileAccess.Write);
            }
            catch
            {
                // Any failure to open, for example a missing directory or no write access, returns
                // false without throwing and before any serialisation work.
                return false;
            }

            // The record is serialised only after the file has opened, so a file that cannot be
            // opened costs no work.
            Write(stream);
            iTestSize = (int)stream.Position;

            try
            {
                // Only the bytes in use go to the file, so the unused remainder of the 1 MiB
                // buffer is never written.
                file.Write(pucBuffer, 0, iTestSize);
                bResult = true;
            }
            catch
            {
                // A write error is reported as false rather than thrown.
                bResult = false;
            }

            // Close errors are ignored. The result reflects only the write itself.
            if (file != null) { try { file.Close(); } catch { } }

            // True only when the write itself completed without throwing.
            return bResult;
        }

        //--------------------------------
        //! Read test from file
        public bool ReadFromFile(string filePath)
        {
            EndianStream stream;
            bool bResult = false;

            // A missing file returns false without throwing.
            if (File.Exists(filePath) == false) { return false; }

            try
            {
                // The little-endian order matches SaveToFile. Any exception while opening, such as
                // an unreadable file, returns false.
                stream = new EndianStream(filePath, EndianStream.ENDIANTYPE.LITTLE_ENDIAN);
            }
            catch
            {
                return false;
            }

            if (stream != null)
            {
                Read(this, stream);
            }

            // This returns true whenever the stream could be opened, whatever Read found in it.
            bResult = true;

            return bResult;
        }

        /// <summary>
        /// Uses the year and month stored on Vehicle. The two-argument overload handles short years
        /// and bad months.
        /// </summary>
        public DateTime GetVehicleDate()
        {
            return GetVehicleDate(Vehicle.year, Vehicle.month);
        }

        /// <summary>
        /// Always returns the first day of a month, so every comparison built on it, as in
        /// UpdateYearDiv, works at month precision.
        /// </summary>
        public DateTime GetVehicleDate(int year, int month)
        {
            // Two-digit years are taken as 2000 onwards. For example, 95 becomes 2095 and 5
            // becomes 2005.
            if (year < 100)
            {
                year = 2000 + year;
            }
            try
            {
                // DateTime throws ArgumentOutOfRangeException for a month outside 1 to 12 or a
                // year outside 1 to 9999, and the catch below turns that into a fallback date.
                return new DateTime(year, month, 1);
            }
            catch
            {
                // An invalid month falls back to January of the same year. If the year itself is
                // invalid, the current time is used.
                try { return new DateTime(year, 1, 1); } catch { return DateTime.Now; }
            }
        }

        //--------------------------------------
        public bool IsRpmManual()
        {
            // Unknown counts as manual, so a test with no RPM source is reported as manual
            // observation.
            if (this.RpmSource == GTRpmType.Manual
              || this.RpmSource == GTRpmType.ManualPrompt
              || this.RpmSource == GTRpmType.Unknown
              )
            {
                return true;
            }
            // Every other RpmSource value returns false, and the reports then print the measured
            // engine speed.
            return false;
        }

        //--------------------------------------
        public DateTime SmokeCalibExpiry
        {
            // AddMonths keeps the day of the month, or uses the last day of the target month when
            // that day does not exist there.
            get
            {
                // A smoke calibration stays valid for 12 months from CalibrationDate.
                return this.CalibrationDate.AddMonths(12);
            }
        }
        //--------------------------------------
        public bool IsTemperatureValid(float temperature)
        {
            // The flag starts valid, so any value not caught below counts as valid. For example,
            // 130 is valid and 130.1 is not, the same cut-off PrintGas uses. A NaN reading fails
            // every comparison below and is therefore reported valid.
            bool blValid = true;

            // -100 and -32000 are rejected as invalid readings, and so is anything above 130.
            if ((temperature == -100) || (temperature == -32000) || (temperature > 130))
                blValid = false;
            return blValid;
        }

        //--------------------------------------
        public GTProcedure UpdateYearDiv(int year, int month, bool passengerVehicle)
        {
            // The vehicle date is always the first of its month. A 07/1986 vehicle is therefore
            // 1986-07-01, which falls before 1986-07-31 and lands in BTW_1975_1986.
            DateTime vehicleDate = GetVehicleDate(year, month);

            // The boundaries are fixed calendar dates. For example, an 08/1975 vehicle gives
            // 1975-08-01, which is not before birth1975, so it lands in BTW_1975_1986. A 07/1975
            // vehicle gives Visual and BEFORE_1975.
            DateTime birth1975 = new DateTime(1975, 8, 1);
            DateTime birth1986 = new DateTime(1986, 7, 31);
            DateTime birth1992 = new DateTime(1992, 7, 31);
            DateTime birth1994 = new DateTime(1994, 8, 01);
            DateTime birth2002 = new DateTime(2002, 8, 31);
            DateTime birth2003 = new DateTime(2002, 9, 01);

            // Comparing Ticks gives the same order as comparing the DateTime values, since every
            // date here is built the same way.
            long vehicleTicks = vehicleDate.Ticks;


            // The bands are tested in ascending order with strict less-than, so a date equal to a
            // boundary falls into the later band.
            if (vehicleTicks < (birth1975.Ticks))
            {
                // Only this band selects Visual, the procedure whose reports show visual checks
                // instead of metered gas readings.
                this.Procedure = GTProcedure.Visual;
                this.YearDiv = GTYearDiv.BEFORE_1975;
            }
            else if (vehicleTicks < (birth1986.Ticks))
            {
                this.Procedure = GTProcedure.NonCatalyst;
                this.YearDiv = GTYearDiv.BTW_1975_1986;
            }
            else if (vehicleTicks < (birth1992.Ticks))
            {
                this.Procedure = GTProcedure.NonCatalyst;
                // For example, a 07/1992 vehicle gives 1992-07-01, which is before birth1992, so
                // it stays in BTW_1986_1992. An 08/1992 vehicle moves to the next band.
                this.YearDiv = GTYearDiv.BTW_1986_1992;
            }
            else if (vehicleTicks < (birth2002.Ticks))
            {
                // From 1992 up to 2002-08-31, petrol gets the Basic Emission Test and every other
                // fuel is treated as non-catalyst.
                if (this.Vehicle.fuel == GTFuelType.PETROL)
                {
                    // Fuel is read from this.Vehicle, not from the arguments, so Vehicle.fuel must
                    // already be set when this method runs.
                    this.Procedure = GTProcedure.BasicEmissionTest;

                    // Non-passenger petrol vehicles dated before 1994-08-01 go back to the
                    // non-catalyst procedure.
                    if (!passengerVehicle)
                    {
                        // For example, a non-passenger petrol 05/1993 vehicle gives 1993-05-01,
                        // which is before 1994-08-01, so it becomes NonCatalyst. The same vehicle
                        // from 08/1994 keeps BasicEmissionTest. Passenger vehicles never take this
                        // step.
                        if (vehicleTicks < birth1994.Ticks)
                        {
                            this.Procedure = GTProcedure.NonCatalyst;
                        }
                            
                    }

                }
                else
                {
                    this.Procedure = GTProcedure.NonCatalyst;
                }
            

                this.YearDiv = GTYearDiv.BTW_1992_2002;
            }
            else
            {
                // For example, 08/2002 gives 2002-08-01, still before birth2002 and so in
                // BTW_1992_2002, while 09/2002 reaches this band. passengerVehicle makes no
                // difference here.
                if (this.Vehicle.fuel == GTFuelType.PETROL)
                {
                    this.Procedure = GTProcedure.BasicEmissionTest;                   
                }
                else
                {
                    this.Procedure = GTProcedure.NonCatalyst;
                }
                // No band in this method produces Catalyst. Only BasicEmissionTest, NonCatalyst
                // and Visual can come back from it.
                this.YearDiv = GTYearDiv.AFTER_2002;
            }
            
            // This returns the chosen procedure and also stores it, together with YearDiv, on this
            // test.
            return this.Procedure;
        }

        //--------------------------------------

        public void MapSmokeDataToGasVars()
        {

            // This copies the per-reading smoke results into the GTGasData arrays that the list
            // view, HTML and thermal reports read. It must run before any of those reports.
            GTGasData opacityArr = this.Meas.SmokeOpacity;
            GTGasData absorptionArr = this.Meas.SmokeAbsorption;
            GTGasData rpmArr = this.Meas.SmokeRpm;
            GTGasData oilTempArr = this.Meas.SmokeOilTemp;
            GTGasData driftArr = this.Meas.SmokeZeroVal;
            // The arrays hold at most 11 readings, and later readings are dropped by the break
            // below.
            float[] drift = new float[11];
            float[] opacity = new float[11];
            float[] absorb = new float[11];
            float[] rpm = new float[11];
            float[] oilTemp = new float[11];
            // sum first collects the drift of every reading kept, and it becomes their mean after
            // the loop.
            float sum = 0f;
            int n;
            List<GTSmokeReading> zeroList = this.Meas.SmokeData.Items;
            for (int i = 0; i < zeroList.Count; i++)
            {
                GTSmokeReading reading = zeroList[i];
                if (i >= opacity.Length) { break; }
                // Each reading contributes only its peak sample, so the opacity, rpm and oil
                // temperature stored for it all come from the same moment.
                GTSmokeSample peakSample = reading.GetPeakSample();
                opacity[i]=peakSample.opacity.val;
                // Absorption is converted from the peak opacity with the EOPL_215_UNFILTERED
                // setting, the same conversion used for the mean absorption further down.
                absorb[i] = peakSample.opacity.ToAbsorption(Units.EOPL_215_UNFILTERED).val;
                rpm[i] = peakSample.rpm;
                oilTemp[i] = peakSample.oilTemperature;
                // Drift is taken from the reading itself, not from its peak sample.
                drift[i] = reading.ZeroDrift.val;
                sum += drift[i];
            }
            // Count is the number of readings kept in the arrays, and the drift mean is only
            // computed when there is at least one reading. With none, it stays 0.
            n = Math.Min(zeroList.Count, opacity.Length);
            // For example, three readings with drift 0.2, 0.4 and 0.6 give a sum of 1.2, n = 3 and
            // a mean of 0.4. Twelve readings keep only the first 11, so n is 11 and the mean
            // covers those 11.
            if (n > 0)
            {
                sum = sum / n;
            }

            // This method does not call SmokeData.Calculate, so RecentMean is whatever that object
            // holds at this moment.
            GTSmokeRecentMean recentMean = this.Meas.SmokeData.RecentMean;
            // With no recent mean available, a fresh GTSmokeRecentMean is used so the mean fields
            // still get a value.
            if (recentMean == null)
            {
                recentMean = new GTSmokeRecentMean();
            }
            // Each array always has 11 slots, and entries from n onwards stay 0. With 6 readings,
            // slots 6 to 10 are zeros, and Count tells the reports how many slots are real.
            opacityArr.SmokeItems = opacity;
            absorptionArr.SmokeItems = absorb;
            rpmArr.SmokeItems = rpm;
            oilTempArr.SmokeItems = oilTemp;
            driftArr.SmokeItems = drift;
            driftArr.MeanSmoke = sum;

            // All five arrays get the same Count. The smoke reports rely on this when one loop
            // indexes both the opacity and the absorption items.
            opacityArr.Count = n;
            absorptionArr.Count = n;
            rpmArr.Count = n;
            oilTempArr.Count = n;
            driftArr.Count = n;

            // The opacity and absorption means come from the recent mean, not from averaging the
            // peak samples above.
            opacityArr.MeanSmoke = recentMean.Average.val;
            // The absorption mean uses the same recent mean and the same conversion, so it agrees
            // with the opacity mean rather than with an average of the per-reading absorptions.
            absorptionArr.MeanSmoke = recentMean.Average.ToAbsorption(Units.EOPL_215_UNFILTERED).val;
            // The oil mean is the final oil temperature, not the average of the per-reading oil
            // values.
            oilTempArr.MeanSmoke = this.Meas.OilTempFinalValue;
        }


        /// <summary>
        /// Sets the verdicts in Results in a fixed order: phase verdicts, the smoke verdict, the
        /// visual checks, the idle downgrade, then the overall result. It does not call
        /// MapSmokeDataToGasVars, so the smoke means it compares are whatever that method last
        /// stored. From settings it reads only reportShowLambda.
        /// </summary>
        public void Calculate(GasSettings settings)
        {
            
            // AU builds judge both fast idle runs whatever the procedure, while UK builds below
            // decide by Procedure. A build that is neither skips all phase and smoke verdicts and
            // goes straight to the visual checks.
            if (Config.IsBuildAU())
            {
                // Both fast idle runs are judged against Limits.FastIdle, and checkLambda takes
                // the value of the reportShowLambda setting.
                Calculate(Results.FastIdle, Meas.FastIdle1Data, Limits.FastIdle, settings.reportShowLambda);
                Calculate(Results.FastIdle2, Meas.FastIdle2Data, Limits.FastIdle, settings.reportShowLambda);
                // This runs before the smoke verdict below, but that verdict reads
                // Meas.SmokeAbsorption.MeanSmoke, which MapSmokeDataToGasVars sets.
                Meas.SmokeData.Calculate();
                // For a smoke test the idle verdict comes from IdleData, and for any other method
                // from InitData. Lambda is not checked in either case.
                if (this.Method == GTMethod.SmokeTest)
                    Calculate(Results.Idle, Meas.IdleData, Limits.Idle, false); // just check limits on test min rpm,etc
                else// combo method
                    Calculate(Results.Idle, Meas.InitData, Limits.Idle,false); // do not check lambda

                if (Method == GTMethod.SmokeTest)
                {
                    // The mean and the limit are both rounded to 2 decimals before the inclusive
                    // comparison, so the verdict matches the displayed figures. For example, a
                    // mean of 1.496 becomes 1.50 and passes a 1.50 limit. The limit is rounded in
                    // place and stays rounded in the record.
                    Meas.SmokeAbsorption.MeanSmoke = (float)Math.Round(Meas.SmokeAbsorption.MeanSmoke, 2);
                    Limits.FastIdle.Absorption.MaxLimit = (float)Math.Round(Limits.FastIdle.Absorption.MaxLimit, 2);
                    // A single mean absorption decides the smoke opacity and overall verdicts of
                    // both phases together.
                    if (Meas.SmokeAbsorption.MeanSmoke <= Limits.FastIdle.Absorption.MaxLimit)
                    {
                        // These assignments replace the Overall values that the phase calls above
                        // just produced. For a smoke test, the absorption comparison alone decides
                        // them at this point.
                        Results.FastIdle.SmokeOpacity = GTResult.PASS;
                        Results.Idle.SmokeOpacity = GTResult.PASS;
                        Results.FastIdle.Overall = GTResult.PASS;
                        Results.Idle.Overall = GTResult.PASS;
                    }
                    else
                    {
                        Results.FastIdle.SmokeOpacity = GTResult.FAIL;
                        Results.Idle.SmokeOpacity = GTResult.FAIL;
                        Results.FastIdle.Overall = GTResult.FAIL;
                        Results.Idle.Overall = GTResult.FAIL;
                    }

                    // The ATQ limit is taken from the idle limits, although the smoke pass limit
                    // above comes from the fast idle limits.
                    float atq_limit = Limits.Idle.ATQ.MaxLimit;

                    // With no ATQ limit defined, the ATQ verdict is left UNKNOWN rather than
                    // judged against the UNDEFINED marker.
                    if (atq_limit == GTLimit.UNDEFINED)
                    {
                        Results.Idle.ATQ = GTResult.UNKNOWN;
                    }
                    else
                    {
                        // The ATQ figure is a linear function of the mean opacity. It must be
                        // strictly below the limit to pass.
                        double atq_value = (2.1489361702127659574468085106383 * Meas.SmokeOpacity.MeanSmoke) + 0.4595744680851063829787234042553;
                        // For example, a mean opacity of 10 gives about 21.95, which passes a
                        // limit of 22 but fails a limit of 21.
                        if (atq_value < atq_limit) // pass
                        {
                            Results.Idle.ATQ = GTResult.PASS;
                        }
                        else
                        {
                            Results.Idle.ATQ = GTResult.FAIL;
                        }
                    }
                }
            }
            else if (Config.IsBuildUK()) // EU 
            {
                // Non-catalyst vehicles get no fast idle verdicts. Only Catalyst adds the second
                // fast idle run.
                if (this.Procedure != GTProcedure.NonCatalyst)
                {
                    Calculate(Results.FastIdle, Meas.FastIdle1Data, Limits.FastIdle, settings.reportShowLambda);

                    if (this.Procedure == GTProcedure.Catalyst)
                    {
                        // The second run is judged against the same Limits.FastIdle as the first.
                        Calculate(Results.FastIdle2, Meas.FastIdle2Data, Limits.FastIdle, settings.reportShowLambda);
                    }
                }

                Meas.SmokeData.Calculate();

                // UK builds always judge idle from IdleData, whatever the method. AU builds use
                // InitData outside smoke tests.
                Calculate(Results.Idle, Meas.IdleData, Limits.Idle, false); // just check limits on test min rpm,etc

                // The UK smoke verdict uses the same rounded, inclusive comparison as the AU
                // branch, but sets no ATQ verdict.
                if (Method == GTMethod.SmokeTest)
                {
                    Meas.SmokeAbsorption.MeanSmoke = (float)Math.Round(Meas.SmokeAbsorption.MeanSmoke, 2);
                    Limits.FastIdle.Absorption.MaxLimit = (float)Math.Round(Limits.FastIdle.Absorption.MaxLimit, 2);
                    if (Meas.SmokeAbsorption.MeanSmoke <= Limits.FastIdle.Absorption.MaxLimit)
                    {
                        Results.FastIdle.SmokeOpacity = GTResult.PASS;
                        Results.Idle.SmokeOpacity = GTResult.PASS;
                        Results.FastIdle.Overall = GTResult.PASS;
                        Results.Idle.Overall = GTResult.PASS;
                    }
                    else
                    {
                        Results.FastIdle.SmokeOpacity = GTResult.FAIL;
                        Results.Idle.SmokeOpacity = GTResult.FAIL;
                        Results.FastIdle.Overall = GTResult.FAIL;
                        Results.Idle.Overall = GTResult.FAIL;
                    }
                }
            }

            // The visual checks start as UNKNOWN on every call, so a result from an earlier run
            // cannot survive. They become ABORT only when the test was aborted with no answer
            // given.
            Results.IdleSpeed = GTResult.UNKNOWN;
            // NORMAL gives PASS and NOT_NORMAL gives FAIL. UNDEF or any other answer leaves
            // UNKNOWN, unless the test was aborted.
            switch (IdleSpeedCheck)
            {
                case GTIdleSpeedCheck.NORMAL:
                    {
                        Results.IdleSpeed = GTResult.PASS;
                        break;
                    }
                case GTIdleSpeedCheck.NOT_NORMAL:
                    {
                        Results.IdleSpeed = GTResult.FAIL;
                        break;
                    }
                default:
                    {
                        if ((this.TestStatus == GTTestStatus.ABORT) || (this.TestStatus == GTTestStatus.ABORT_KEEP_RESULT))
                        {
                            Results.IdleSpeed = GTResult.ABORT;
                        }
                        break;
                    }
            }

            // Both visual smoke verdicts are reset together before their two switches run.
            Results.SmokeLevel = GTResult.UNKNOWN;
            Results.SmokeLevel2 = GTResult.UNKNOWN;
            // SmokeCheck1 reads only the low nibble of SmokeType, so this verdict ignores check 2
            // entirely.
            switch (this.SmokeCheck1)
            {
                case GTSmokeType.NORMAL:
                    {
                        Results.SmokeLevel = GTResult.PASS;
                        break;
                    }
                case GTSmokeType.NOT_NORMAL:
                            {
                                Results.SmokeLevel = GTResult.FAIL;
                                break;
                            }
                default:
                            {
                                if ((this.TestStatus == GTTestStatus.ABORT) || (this.TestStatus == GTTestStatus.ABORT_KEEP_RESULT))
                                {
                                    Results.SmokeLevel = GTResult.ABORT;
                                }
                                break;
                            }
            }//switch

            // SmokeCheck2 reads the high nibble. Its verdict goes to SmokeLevel2, which, unlike
            // SmokeLevel, plays no part in the idle downgrade below.
            switch (this.SmokeCheck2)
            {
                case GTSmokeType.NORMAL:
                    {
                        Results.SmokeLevel2 = GTResult.PASS;
                        break;
                    }
                case GTSmokeType.NOT_NORMAL:
                    {
                        Results.SmokeLevel2 = GTResult.FAIL;
                        break;
                    }
                default:
                    {
                        if ((this.TestStatus == GTTestStatus.ABORT) || (this.TestStatus == GTTestStatus.ABORT_KEEP_RESULT))
                        {
                            Results.SmokeLevel2 = GTResult.ABORT;
                        }
                        break;
                    }
            }//switch

            // A passing idle phase is downgraded when the visual smoke check or the idle speed
            // check failed. A failing idle phase is never upgraded here.
            if (this.Results.Idle.Overall == GTResult.PASS)
            {
                // For example, an idle PASS with SmokeLevel FAIL becomes an idle FAIL, and so does
                // an idle PASS with IdleSpeed FAIL. SmokeLevel2 has no effect here.
                if (this.Results.SmokeLevel == GTResult.FAIL || this.Results.IdleSpeed == GTResult.FAIL)
                {
                    this.Results.Idle.Overall = GTResult.FAIL;
                }

            }
            // Only a complete or still running test gets PASS or FAIL. Any other status makes the
            // overall result ABORT.
            if (this.TestStatus == GTTestStatus.COMPLETE || this.TestStatus == GTTestStatus.RUNNING)
            {
                // PASS is the starting value, and only the fast idle and idle phase results can
                // turn it to FAIL. FastIdle2 counts only through the Catalyst recheck below.
                this.Results.Overall = GTResult.PASS;
                // For a UK NonCatalyst test this method does not recompute FastIdle.Overall, so
                // that field keeps whatever value the Results object already held.
                if (this.Results.FastIdle.Overall == GTResult.FAIL || this.Results.Idle.Overall == GTResult.FAIL)
                {
                    this.Results.Overall = GTResult.FAIL;
                    // For Catalyst, a fast idle 1 failure alone does not fail the test. The
                    // verdict is taken again from fast idle 2 and idle, so a good second fast idle
                    // run can turn the result back to PASS.
                    if (this.Procedure == GTProcedure.Catalyst)
                    {
                        // For example, FastIdle FAIL, FastIdle2 PASS and Idle PASS give PASS. When
                        // FastIdle and Idle both pass this block is never entered, so a FastIdle2
                        // failure alone does not fail the test.
                        if (this.Results.FastIdle2.Overall == GTResult.FAIL || this.Results.Idle.Overall == GTResult.FAIL)
                        {
                            this.Results.Overall = GTResult.FAIL;
                        }
                        else
                        {
                            this.Results.Overall = GTResult.PASS;
                        }
                    }
                }
            }
            else
            {
                this.Results.Overall = GTResult.ABORT;
            }
        }
        /// <summary>
        /// A thin wrapper that passes this test's RpmSource and TestStatus, with the given limit
        /// and lambda flag, to the data object's CalculatePassFail.
        /// </summary>
        public void Calculate(GTResultItem result, GTGasData data, GTGasDataLimit limit, bool checkLambda)
        {
            // The result is written into the result object that is passed in. This method returns
            // nothing.
            data.CalculatePassFail(result, limit, this.RpmSource, this.TestStatus, checkLambda);
        }

        //-------------------------------------
        public void ShowResults(ListView  lvObject)
        {
            // A null list view is ignored rather than treated as an error.
            if (lvObject == null) { return; }
            // Items are cleared before the method is known, so a method with no layout leaves an
            // empty list. Column headers are not reset here.
            lvObject.Items.Clear();

            // Australian basic and smoke tests set their own columns. The EU branch relabels them,
            // and any other method leaves the list empty.
            if (this.Method == GTMethod.AustralianBasic)
            {
                ShowResultsAusBasic(lvObject);
                return;
            }

            if (this.Method == GTMethod.SmokeTest)
            {
                // Visual smoke tests list the two check answers. Any other smoke procedure lists
                // the per-reading absorption table.
                if (this.Procedure == GTProcedure.SmokeVisual)
                {
                    ShowResultsSmokeVisual(lvObject);
                }
                else
                {
                    ShowResultsSmokeBasic(lvObject);
                }
                return;
            }

            if (this.Method == GTMethod.EuropeanVosa)
            {
                // ListView.Columns[4] throws ArgumentOutOfRangeException unless the list view
                // already has at least five columns. This method renames columns but never adds
                // any.
                lvObject.Columns[0].Text = "Test";
                lvObject.Columns[1].Text = "Field";
                lvObject.Columns[2].Text = "Limits";
                lvObject.Columns[3].Text = "Actual Value";
                lvObject.Columns[4].Text = "Result";
                // Any procedure other than these four adds no rows and leaves only the renamed
                // headers.
                switch (Procedure)
                {

                    case GTProcedure.Visual: ShowResultsEuVisualTest(lvObject);  break;
                    case GTProcedure.NonCatalyst: ShowResultsEuNonCatalyst(lvObject);  break;
                    case GTProcedure.BasicEmissionTest: ShowResultsEuBET(lvObject);  break;
                    case GTProcedure.Catalyst: ShowResultsEuCatalyst(lvObject);  break;
                    default: break;
                }

            }
        }
        // ------------------
        private void ShowResultsAusBasic(ListView lvObject)
        {
            // Builds two sections: fast idle with RPM, CO, HC and lambda, then idle with RPM and
            // CO. Each data row has a space in its first column, and each heading row fills only
            // that column.
            ListViewItem lvItem;
            String sTestField = "";
            String sLimit = "";
            String sValue = "";
            String sResult = "";
            
            lvObject.Columns[0].Text = "Test";
            lvObject.Columns[1].Text = "Field";
            lvObject.Columns[2].Text = "Limits";
            lvObject.Columns[3].Text = "Actual Value";
            lvObject.Columns[4].Text = "Result";
            
            // The fast idle heading text comes from Config, so it can differ between builds.
            lvItem = new ListViewItem(Config.GetFastIdleTitle());
            lvObject.Items.Add(lvItem);
            
            lvItem = new ListViewItem(" ");
            // GenFieldValues overwrites all four ref strings on every call, so reusing the same
            // variables row after row cannot carry a value over from the previous row.
            GenFieldValues(GasFields.RPM, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);

            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");   /* Tick box for all columns but testfield */
            GenFieldValues(GasFields.CO, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);

            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);
            
            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.HC, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);

            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);
            
            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.LAMBDA, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);

            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem("Idle");
            lvObject.Items.Add(lvItem);
            
            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.RPM, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);

            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.CO, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);

            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);
        }

        /// <summary>
        /// Calculate, the visual smoke ListView and HTML, and the slips read the two checks through
        /// these properties.
        /// </summary>
        public GTSmokeType SmokeCheck1
        {
            // SmokeType packs two visual checks into one byte: the low nibble is check 1 and the
            // high nibble is check 2. For example, a SmokeType of 0x21 reads back as check 1 = 1
            // and check 2 = 2.
            get{ return (GTSmokeType)((byte)SmokeType & (byte )0x0F); }
            set {
                    byte newVal; 
                    byte val=(byte)value;
                    // Keep the high nibble, which holds check 2, and replace only the low nibble.
                    // A value above 15 is masked down to its low four bits.
                    newVal = (byte)((byte)SmokeType & (byte )0xF0);
                    newVal |= (byte)((byte)val & (byte )0x0F);
                    SmokeType =(GTSmokeType ) newVal; 
                }
        }
        public GTSmokeType SmokeCheck2
        {
            // The shift leaves only the high nibble, so check 2 never sees the bits of check 1.
            get { return (GTSmokeType)((byte)SmokeType >> 4); }
            set
            {
                byte newVal;
                byte val = (byte)value;
                // Keep the low nibble, which holds check 1, and move the new value into the high
                // nibble. For example, with SmokeType 0x01 and value 2, the byte becomes 0x21.
                newVal = (byte)((byte)SmokeType & (byte)0x0F);
                newVal |= (byte)(((byte)val & (byte)0x0F) << 4);
                SmokeType = (GTSmokeType)newVal;
            }
        }

        //------------
        public GTLimit OilTempLimit
        {
            get
            {
                // The idle limit wins when its minimum is defined. Otherwise the fast idle limit
                // is returned, even if its minimum is undefined too.
                if (Limits.Idle.Oil.MinLimit != GTLimit.UNDEFINED)
                    return Limits.Idle.Oil;
                else return Limits.FastIdle.Oil;
            }
        }
        private void ShowResultsSmokeVisual(ListView lvObject)
        {
            // No column headers are set here, so the list keeps whichever headers an earlier
            // layout left.
            ListViewItem lvItem;
            String sTestField = "";
            String sLimit = "";
            String sValue = "";

            lvItem = new ListViewItem("Visual Smoke Test");
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            lvItem.SubItems.Add("Smoke Check 1");
            lvItem.SubItems.Add(sLimit);
            // Both checks are read once, up front, from the two nibbles of SmokeType.
            GTSmokeType smokeVal = this.SmokeCheck1;
            GTSmokeType smokeVal2 = this.SmokeCheck2;
            // The value column shows the answer itself. The limit column stays empty because
            // sLimit is never assigned in this method.
            lvItem.SubItems.Add(GasTypes.ToString(smokeVal));

            // A check answer of NONE always displays as Pass. UNDEF shows a dash, and any other
            // answer shows the stored smoke level result.
            if (smokeVal == GTSmokeType.NONE)
            {
                lvItem.SubItems.Add(GasTypes.ToString(GTResult.PASS));
            }
            else if (smokeVal == GTSmokeType.UNDEF)
            {
                lvItem.SubItems.Add("-");
            }
            else
            {
                lvItem.SubItems.Add(GasTypes.ToString(Results.SmokeLevel));
            }

            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            lvItem.SubItems.Add("Smoke Check 2");
            lvItem.SubItems.Add(sLimit);
            
            lvItem.SubItems.Add(GasTypes.ToString(smokeVal2));

            if (smokeVal2 == GTSmokeType.NONE)
            {
                lvItem.SubItems.Add(GasTypes.ToString(GTResult.PASS));
            }
            else if (smokeVal2 == GTSmokeType.UNDEF)
            {
                lvItem.SubItems.Add("-");
            }
            else
            {
                lvItem.SubItems.Add(GasTypes.ToString(Results.SmokeLevel2));
            }
            lvObject.Items.Add(lvItem);

            // The overall row has an empty first column rather than a space, and its value column
            // stays blank.
            lvItem = new ListViewItem("");

            sTestField = "Overall";
            lvItem.SubItems.Add(sTestField);

            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(GasTypes.ToString(this.Results.Overall));

            lvObject.Items.Add(lvItem);
        }
        // -------------
        private void ShowResultsSmokeBasic(ListView lvObject)
        {
            // Relabels the columns for the smoke table, then adds one row per absorption reading
            // and a final mean row.
            ListViewItem lvItem;
            String sAbsorption= "";
            String sLimit = "";
            String sOpacity = "";
            String sResult = "";

            lvObject.Columns[0].Text = "Index";
            lvObject.Columns[1].Text = "Absorption";
            lvObject.Columns[2].Text = "Limit";
            lvObject.Columns[3].Text = "Opacity";
            lvObject.Columns[4].Text = "Result";

            lvItem = new ListViewItem("Smoke Test");
            lvObject.Items.Add(lvItem);

            // For example, a limit of 1.5 prints as "1.50 m⁻¹", using the superscript minus and
            // superscript one characters.
            sLimit = Limits.FastIdle.Absorption.MaxLimit.ToString("0.00") + " m" + '\u207B' + '\u00B9';
            
            float absLimit=Limits.FastIdle.Absorption.MaxLimit;
            // The loop runs to SmokeAbsorption.Count but also indexes SmokeOpacity.SmokeItems, so
            // both arrays must hold at least that many entries. MapSmokeDataToGasVars gives them
            // the same Count.
            for (int i = 0; i < Meas.SmokeAbsorption.Count; i++)
            {
                // Readings are numbered from 1 in the first column.
                lvItem = new ListViewItem((i+1).ToString());  // index
                
                sAbsorption = Meas.SmokeAbsorption.SmokeItems[i].ToString("0.00") + " m" + '\u207B' + '\u00B9';
                // Opacity shows one decimal and absorption two.
                sOpacity = Meas.SmokeOpacity.SmokeItems[i].ToString("0.0") + " %";
                // A reading exactly on the limit shows Fail here, although the overall verdict in
                // Calculate passes a mean equal to the limit.
                if (Meas.SmokeAbsorption.SmokeItems[i] >= absLimit) 
                {
                    sResult = "Fail";
                }
                else
                {
                    sResult = "Pass";
                }

                lvItem.SubItems.Add(sAbsorption);
                lvItem.SubItems.Add(sLimit);
                lvItem.SubItems.Add(sOpacity);
                lvItem.SubItems.Add(sResult);
                lvObject.Items.Add(lvItem);
            }

            lvItem = new ListViewItem("Mean");

            // The means are only shown once a PASS or FAIL exists. Abort and unknown results leave
            // them blank.
            if (this.Results.Overall == GTResult.PASS || this.Results.Overall == GTResult.FAIL)
            {
                sAbsorption = Meas.SmokeAbsorption.MeanSmoke.ToString("0.00") + " m" + '\u207B' + '\u00B9';
                sOpacity = Meas.SmokeOpacity.MeanSmoke.ToString("0.0") + " %";
            }
            else
            {
                sAbsorption = "";
                sOpacity = "";
            }
            // The overall result text is shown even when the mean cells are left blank.
            sResult = GasTypes.ToString(this.Results.Overall);

            lvItem.SubItems.Add(sAbsorption);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sOpacity);
            lvItem.SubItems.Add(sResult);

            lvObject.Items.Add(lvItem);
        }   // ShowResultsSmokeBasic

        // -------------
        private void ShowResultsEuVisualTest(ListView lvObject)
        {
            // The Visual layout has an idle speed row, a smoke level row and an overall row, all
            // with empty limit columns.
            ListViewItem lvItem;
            String sLimit = "";
            String sValue = "";
            String sResult = "";


            lvItem = new ListViewItem("Visual Test");
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");   /* Tick box for all columns but testfield */
            lvItem.SubItems.Add("Idle Speed");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            // The idle speed row shows only its verdict. The answer itself is not listed.
            sResult = GasTypes.ToString(this.Results.IdleSpeed);
            lvItem.SubItems.Add(sResult); // display overall result for vosaVisual tests
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            lvItem.SubItems.Add("Smoke Level");
            lvItem.SubItems.Add(sLimit);
            // This prints the whole SmokeType byte, both nibbles, while the EU HTML and slip
            // layouts print SmokeCheck1.
            lvItem.SubItems.Add(GasTypes.ToString(this.SmokeType));
            lvItem.SubItems.Add(GasTypes.ToString(this.Results.SmokeLevel));
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem("");

            lvItem.SubItems.Add("Overall");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(GasTypes.ToString(this.Results.Overall));
            lvObject.Items.Add(lvItem);
        }

        // -------------
        private void ShowResultsEuNonCatalyst(ListView lvObject)
        {
            ListViewItem lvItem;
            String sTestField = "";
            String sLimit = "";
            String sValue = "";
            String sResult = "";

            lvItem = new ListViewItem("Non-Catalyst Test");
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            // Non-catalyst tests show only idle data: CO and HC, then the smoke level, then the
            // overall row.
            GenFieldValues(GasFields.CO, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.HC, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            lvItem.SubItems.Add("Smoke Level");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add(GasTypes.ToString(this.SmokeType));
            lvItem.SubItems.Add(GasTypes.ToString(this.Results.SmokeLevel));
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem("");

            lvItem.SubItems.Add("Overall");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add(GasTypes.ToString(this.Results.Overall));
            lvObject.Items.Add(lvItem);
        }
        // -------------
        private void ShowResultsEuBET(ListView lvObject)
        {
            ListViewItem lvItem;
            String sTestField = "";
            String sLimit = "";
            String sValue = "";
            String sResult = "";


            // The layout is a preliminary block (temperature method, optional oil reading and RPM
            // source), a fast idle block and a natural idle block, separated by blank rows.
            lvItem = new ListViewItem("Basic Emission Test (BET)");
            lvObject.Items.Add(lvItem);
            lvObject.Items.Add(new ListViewItem(" "));

            lvItem = new ListViewItem("Preliminary");
            lvItem.SubItems.Add("Temperature indication");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add(GasTypes.ToString(this.TempCheckMethod));
            lvItem.SubItems.Add("");
            lvObject.Items.Add(lvItem);

            // The oil temperature row only appears when a sensor was used. Manual methods show
            // only the method name in the preliminary row.
            if (this.TempCheckMethod == GTTempCheckType.SENSOR)
            {
                lvItem = new ListViewItem(" ");
                // The oil reading comes from the first fast idle run and is judged against the
                // fast idle minimum.
                GenFieldValues(GasFields.OIL, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
                lvItem.SubItems.Add("Temperature:");
                lvItem.SubItems.Add(sLimit);
                lvItem.SubItems.Add(sValue);
                lvItem.SubItems.Add(sResult);
                lvObject.Items.Add(lvItem);
            }

            lvItem = new ListViewItem(" ");
            lvItem.SubItems.Add("RPM sensing");
            lvItem.SubItems.Add("");
            // The RPM source name is shown without a verdict.
            lvItem.SubItems.Add(GasTypes.ToString(this.RpmSource));
            lvItem.SubItems.Add("");
            lvObject.Items.Add(lvItem);


            lvItem = new ListViewItem(Config.GetFastIdleTitle()+" Test");
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            // The title from GenFieldValues is replaced by Engine Speed, while its limit, value
            // and verdict are kept.
            GenFieldValues(GasFields.RPM, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add("Engine Speed");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.CO, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.HC, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.LAMBDA, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            // The lambda symbol is appended to the Lambda title.
            lvItem.SubItems.Add(sTestField + " (λ)");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);


            lvObject.Items.Add(new ListViewItem(" "));
            lvObject.Items.Add(new ListViewItem("Natural Idle"));

            lvItem = new ListViewItem(" ");
            // Natural idle shows only RPM and CO, from IdleData against Limits.Idle.
            GenFieldValues(GasFields.RPM, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add("Engine Speed");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.CO, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvObject.Items.Add(new ListViewItem(" "));

            // The overall row reads Results.Overall as Calculate, or a later report builder, left
            // it.
            lvItem = new ListViewItem("Result");
            lvItem.SubItems.Add("Overall");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add(GasTypes.ToString(this.Results.Overall));
            lvObject.Items.Add(lvItem);
        }
        // -------------
        private void ShowResultsEuCatalyst(ListView lvObject)
        {
            ListViewItem lvItem;
            String sTestField = "";
            String sLimit = "";
            String sValue = "";
            String sResult = "";

            // The rows match the BET layout under a different heading. The second fast idle run is
            // not listed in this view.
            lvItem = new ListViewItem("Catalyst Test");
            lvObject.Items.Add(lvItem);
            lvObject.Items.Add(new ListViewItem(" "));

            lvItem = new ListViewItem("Preliminary");
            lvItem.SubItems.Add("Temperature indication");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add(GasTypes.ToString(this.TempCheckMethod));
            lvItem.SubItems.Add("");
            lvObject.Items.Add(lvItem);

            if (this.TempCheckMethod == GTTempCheckType.SENSOR)
            {
                lvItem = new ListViewItem(" ");
                GenFieldValues(GasFields.OIL, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
                lvItem.SubItems.Add("Temperature:");
                lvItem.SubItems.Add(sLimit);
                lvItem.SubItems.Add(sValue);
                lvItem.SubItems.Add(sResult);
                lvObject.Items.Add(lvItem);
            }

            lvItem = new ListViewItem(" ");
            lvItem.SubItems.Add("RPM sensing");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add(GasTypes.ToString(this.RpmSource));
            lvItem.SubItems.Add("");
            lvObject.Items.Add(lvItem);


            lvItem = new ListViewItem(Config.GetFastIdleTitle() + " Test");
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.RPM, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add("Engine Speed");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.CO, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.HC, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.LAMBDA, Meas.FastIdle1Data, Limits.FastIdle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField + " (λ)");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);


            lvObject.Items.Add(new ListViewItem(" "));
            lvObject.Items.Add(new ListViewItem("Natural Idle"));

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.RPM, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add("Engine Speed");
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvItem = new ListViewItem(" ");
            GenFieldValues(GasFields.CO, Meas.IdleData, Limits.Idle, ref sTestField, ref sLimit, ref sValue, ref  sResult);
            lvItem.SubItems.Add(sTestField);
            lvItem.SubItems.Add(sLimit);
            lvItem.SubItems.Add(sValue);
            lvItem.SubItems.Add(sResult);
            lvObject.Items.Add(lvItem);

            lvObject.Items.Add(new ListViewItem(" "));

            lvItem = new ListViewItem("Result");
            lvItem.SubItems.Add("Overall");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add("");
            lvItem.SubItems.Add(GasTypes.ToString(this.Results.Overall));
            lvObject.Items.Add(lvItem);
        }
        //---------------------------
        static public string GetTitle(GasFields field)
        {
            // Any field without a case returns "?".
            string sResult = "?";
            switch (field)
            {
                case GasFields.AFR: sResult = "AFR"; break;
                case GasFields.LAMBDA: sResult = "Lambda"; break;
                case GasFields.PEF: sResult = "PEF"; break;
                case GasFields.CO: sResult = "CO"; break;
                case GasFields.CO2: sResult = "CO2"; break;
                // CO and CO_PPM share a title, and only the unit in the printed value tells them
                // apart.
                case GasFields.CO_PPM: sResult = "CO"; break;
                case GasFields.HC: sResult = "HC"; break;
                case GasFields.NOX: sResult = "NOX"; break;
                case GasFields.O2: sResult = "O2"; break;
                case GasFields.OIL: sResult = "OIL"; break;
                case GasFields.RPM: sResult = "RPM"; break;
                // GenHtmlFieldCode uses these two titles for the per-reading and mean smoke rows
                // in place of the field titles.
                case GasFields.DPM_MAX: sResult = "DPM MAX"; break;
                case GasFields.DPM_AVG: sResult = "DPM AVG"; break;
                case GasFields.SMOKEOPACITY: sResult = "Smoke"; break;
                case GasFields.SMOKEABSORPTION: sResult = "Smoke"; break;
                case GasFields.DPM_OPACITY: sResult = "DPM"; break;
                case GasFields.DPM_ABSORP: sResult = "DPM"; break;
                case GasFields.OPACITY_MEAN: sResult = "Smoke (mean)"; break;
                case GasFields.ABSORPT_MEAN: sResult = "Smoke (mean)"; break;
                case GasFields.ATQ_NUMBER: sResult= "ATQ"; break;
            }
            return sResult;
        }

        static public string GetFormat(GasFields field)
        {
            // Each pattern here except ATQ_NUMBER's matches the one PrintGas uses for the same
            // field. Fields without a case return "?".
            string sResult = "?";
            switch (field)
            {
                case GasFields.AFR: sResult = "0.000"; break;
                case GasFields.LAMBDA: sResult = "0.000"; break;
                case GasFields.PEF: sResult = "0.000"; break;
                case GasFields.CO: sResult = "0.000"; break;
                case GasFields.CO_PPM: sResult = "0"; break;
                case GasFields.CO2: sResult = "0.00"; break;
                case GasFields.HC: sResult = "0"; break;
                case GasFields.NOX: sResult = "0"; break;
                case GasFields.O2: sResult = "0.00"; break;
                case GasFields.OIL: sResult = "0"; break;
                case GasFields.RPM: sResult = "0"; break;
                case GasFields.SMOKEABSORPTION: sResult = "0.00"; break;
                case GasFields.SMOKEOPACITY: sResult = "0.0"; break;
                case GasFields.DPM_OPACITY: sResult = "0.0"; break;
                case GasFields.DPM_ABSORP: sResult = "0.00"; break;
                case GasFields.ATQ_NUMBER: sResult = "0.0"; break;
            }
            return sResult;
        }

        static public string GetUnit(GasFields field)
        {
            // These units carry no leading space, while PrintGas adds one. OIL is always Celsius
            // here, whatever the unit setting.
            string sResult = "?";
            switch (field)
            {
                case GasFields.AFR: sResult = ""; break;
                case GasFields.LAMBDA: sResult = ""; break;
                case GasFields.PEF: sResult = ""; break;
                case GasFields.CO: sResult = "%"; break;
                case GasFields.CO_PPM: sResult = "ppm"; break;
                case GasFields.CO2: sResult = "%"; break;
                case GasFields.HC: sResult = "ppm"; break;
                case GasFields.NOX: sResult = "ppm"; break;
                case GasFields.O2: sResult = "%"; break;
                case GasFields.OIL: sResult = "°C"; break;
                case GasFields.RPM: sResult = "rpm"; break;
                case GasFields.SMOKEABSORPTION: sResult = "m" + '\u207B' + '\u00B9'; break;
                case GasFields.SMOKEOPACITY: sResult = "%"; break;
                case GasFields.DPM_OPACITY: sResult = "%"; break;
                case GasFields.DPM_ABSORP: sResult = "m" + '\u207B' + '\u00B9'; break;
                case GasFields.ATQ_NUMBER: sResult = "mg/m³"; break;
            }
            return sResult;
        }

        //------------
        static public GTLimit GetLimit(GasFields field, GTGasDataLimit  limits)
        {
            // Returns null for fields with no case, such as AFR, PEF or the smoke means, so
            // callers must check the result before using it.
            GTLimit limit = null;

            switch (field)
            {
                // The direct cases return the stored GTLimit object itself, not a copy. GTLimit is
                // a class, as its null initial value above shows, so a caller that edits the
                // result changes the test's limits.
                case GasFields.LAMBDA: limit = limits.Lambda; break;
                case GasFields.CO: limit = limits.Co; break;
                case GasFields.CO_PPM:
                    {
                        // The CO percent limit is converted to ppm on a new limit object, so the
                        // stored limits are not changed. Undefined bounds stay undefined.
                        GTLimit newLimit = new GTLimit();
                        if (limits.Co.MaxLimit != GTLimit.UNDEFINED)
                        {
                            newLimit.MaxLimit = Units.GasPercentToPPM(limits.Co.MaxLimit);
                        }
                        if (limits.Co.MinLimit != GTLimit.UNDEFINED)
                        {
                            newLimit.MinLimit = Units.GasPercentToPPM(limits.Co.MinLimit);
                        }
                        limit = newLimit;
                    }
                    break;
                case GasFields.CO2: limit = limits.Co2; break;
                case GasFields.HC: limit = limits.Hc; break;
                case GasFields.NOX: limit = limits.Nox; break;
                case GasFields.O2: limit = limits.O2; break;
                case GasFields.OIL: limit = limits.Oil; break;
                case GasFields.RPM: limit = limits.Rpm; break;
                case GasFields.SMOKEABSORPTION:
                case GasFields.DPM_ABSORP:
                    {
                        GTLimit newLimit = new GTLimit();
                        // UK builds use the stored absorption limits directly. Other builds derive
                        // absorption from the opacity limits.
                        if (AutoGasLib.Config.IsBuildUK())
                        {
                            if (limits.Absorption.MaxLimit != GTLimit.UNDEFINED)
                            {
                                newLimit.MaxLimit = (float)limits.Absorption.MaxLimit;
                            }

                            if (limits.Absorption.MinLimit != GTLimit.UNDEFINED)
                            {
                                newLimit.MinLimit = (float)limits.Absorption.MinLimit;
                            }
                        }
                        else
                        {
                             
                            if (limits.SmokeOpacity.MaxLimit != GTLimit.UNDEFINED)
                            {
                                // The opacity bounds are converted to absorption with the
                                // EOPL_215_UNFILTERED setting.
                                newLimit.MaxLimit = (float)Units.GetAbsorption(limits.SmokeOpacity.MaxLimit, Units.EOPL_215_UNFILTERED);
                            }

                            if (limits.SmokeOpacity.MinLimit != GTLimit.UNDEFINED)
                            {
                                newLimit.MinLimit = (float)Units.GetAbsorption(limits.SmokeOpacity.MinLimit, Units.EOPL_215_UNFILTERED);
                            }
                        }
                        limit = newLimit;
                    }

                    break;
                case GasFields.SMOKEOPACITY:
                case GasFields.DPM_OPACITY: limit = limits.SmokeOpacity; break;
                case GasFields.ATQ_NUMBER: limit = limits.ATQ; break;
            }
            return limit;
        }
        static public string GetValue(GasFields field, GasBenchDataType data, bool showUnit)
        {
            // GetValue runs before the range checks below, so an out-of-range oil sample still
            // feeds the shared moving average before N/A is returned.
            float value = GasTestType.GetValue(field, data);

            // Oil above 130 shows as N/A, and lambda above 99 shows as ">99" instead of a number.
            if (field == GasFields.OIL && data.Oil > 130) { return "N/A"; }
            // Both checks look at the raw reading, not the smoothed oil value.
            if (field == GasFields.LAMBDA && data.Lambda > 99) { return ">99"; }

            return GasTestType.PrintGas(field, value, showUnit);
        }
        static public float GetValue(GasFields field, GasBenchDataType data)
        {
            // Fields without a case return 0.
            float value = 0;
            switch (field)
            {
                case GasFields.AFR: value = data.Afr; break;
                case GasFields.LAMBDA: value = data.Lambda; break;
                case GasFields.PEF: value = data.Pef; break;
                case GasFields.CO: value = data.Co; break;
                // CO_PPM is always derived from the percent reading rather than read separately.
                case GasFields.CO_PPM: value = Units.GasPercentToPPM(data.Co); break;
                case GasFields.CO2: value = data.Co2; break;
                case GasFields.HC: value = data.Hc; break;
                case GasFields.NOX: value = data.Nox; break;
                case GasFields.O2: value = data.O2; break;
                // Oil goes through the moving average, so this returns a smoothed value that
                // changes on each call.
                case GasFields.OIL: value = CalcAverageOilTemp(data.Oil); break;
                case GasFields.RPM: value = data.Rpm; break;
                case GasFields.SMOKEABSORPTION:
                case GasFields.DPM_ABSORP: value = data.SmokeOpacity.ToAbsorption(Units.EOPL_215_UNFILTERED).val; break;
                case GasFields.SMOKEOPACITY:
                case GasFields.DPM_OPACITY: value = data.SmokeOpacity.val; break;
            }
            return value;
        }
        /// <summary>
        /// For example, from an average of 0, a sample of 100 gives 100 × 2 / 201 ≈ 0.995, and each
        /// later sample closes about 1% of the remaining gap. The value is static, so calls made
        /// through any instance update the same average.
        /// </summary>
        static public float CalcAverageOilTemp(float oilTempSample)
        {
            // EMA = Exponential Moving Average
            oilTempEma = oilTempEma + ((oilTempSample - oilTempEma) * 2 / (OIL_TEMP_EMA_WINDOW + 1));
            return oilTempEma;
        }
        //-------------
        public static string floatToString(float f)
        {
            // float.ToString() uses the current culture, so the decimal separator follows the
            // machine's settings.
            return f.ToString();
        }
        //---------------------------
        static public float GetValue(GasFields field, GTGasData data)
        {
            // Unlike the bench-data overload, oil is returned raw here, without smoothing. Fields
            // without a case return 0.
            float value = 0;
            switch (field)
            {
                case GasFields.AFR: value = data.Afr; break;
                case GasFields.LAMBDA: value = data.Lambda; break;
                case GasFields.PEF: value = data.Pef; break;
                case GasFields.CO: value = data.Co; break;
                case GasFields.CO_PPM: value = Units.GasPercentToPPM(data.Co); break;
                case GasFields.CO2: value = data.Co2; break;
                case GasFields.HC: value = data.Hc; break;
                case GasFields.NOX: value = data.Nox; break;
                case GasFields.O2: value = data.O2; break;
                case GasFields.OIL: value = data.Oil; break;
                case GasFields.RPM: value = data.Rpm; break;
                case GasFields.SMOKEABSORPTION:
                case GasFields.DPM_ABSORP: value = data.Opacity.ToAbsorption(Units.EOPL_215_UNFILTERED).val; break;
                case GasFields.SMOKEOPACITY:
                case GasFields.DPM_OPACITY: value = data.Opacity.val; break;
            }
            return value;
        }
        //--------------
        static public string GetValue(GasFields field, GTGasData data, bool showUnit)
        {
            // No range check happens here beyond the oil and RPM markers inside PrintGas.
            float value=GetValue(field,data);
            return PrintGas(field, value,showUnit);
        }
        //----------------
        static public bool GenFieldValues(GasFields field, GTGasData data, GTGasDataLimit limit, ref string sTitle, ref string sLimit, ref string sValue, ref string sResult)
        {
            // Metric is assumed, which only changes how an oil temperature is printed.
            return GenFieldValues(field, data, limit, ref sTitle, ref sLimit, ref sValue, ref sResult, true);
        }
        //----------------
        static public bool GenFieldValues(GasFields field, GTGasData data, GTGasDataLimit limit, ref string sTitle, ref string sLimit, ref string sValue, ref string sResult, bool isMetric)
        {
            // Constructing this object runs Initialise, which resets the shared oil temperature
            // average to 0.
            GasTestType testData = new GasTestType();

            sTitle = GasTestType.GetTitle(field);
            // A single space marks an empty cell. GenHtmlFieldCode replaces it with &nbsp;, and
            // the ListView shows it as blank.
            sLimit = " ";
            sValue = " ";
            sResult = " ";
            switch (field)
            {
                case GasFields.AFR:
                    // AFR and PEF get a value but never a limit or a verdict.
                    sValue = GasTestType.PrintGas(field, data.Afr); break;
                case GasFields.LAMBDA:
                    sValue = GasTestType.PrintGas(field, data.Lambda);
                    // The limit text depends on which lambda bounds exist: both give a range, and
                    // one alone gives a single bound. With no bounds, only the value is shown.
                    if (limit.Lambda.MaxLimit != GTLimit.UNDEFINED && limit.Lambda.MinLimit != GTLimit.UNDEFINED)
                    {
                        // For example, limits of 0.97 and 1.03 print as "0.970 - 1.030". A reading
                        // of 1.05 is above the maximum and fails.
                        sLimit = GasTestType.PrintGas(field, limit.Lambda.MinLimit)+ " - " + GasTestType.PrintGas(field, limit.Lambda.MaxLimit);
                        GTResult enumResult = GasTestType.GetPassFail(data.Lambda, limit.Lambda);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult);            
                        // This records the last lambda verdict in a static field that
                        // GenerateHtmlResultsCombo reads. It is shared across all instances and is
                        // only overwritten when a lambda limit exists and the verdict is known.
                        lambda_result = sResult;
                        }
                    }
                    else if (limit.Lambda.MaxLimit == GTLimit.UNDEFINED && limit.Lambda.MinLimit != GTLimit.UNDEFINED) // min limit
                    {
                        // With only a minimum, the limit text is the minimum followed by "<=", for
                        // example "0.970 <=".
                        sLimit = GasTestType.PrintGas(field, limit.Lambda.MinLimit) + " <=" ;
                        GTResult enumResult = GasTestType.GetPassFail(data.Lambda, limit.Lambda);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult);
                        lambda_result = sResult;
                        }
                    }
                    else if (limit.Lambda.MaxLimit != GTLimit.UNDEFINED && limit.Lambda.MinLimit == GTLimit.UNDEFINED) //max limit
                    {
                        sLimit = GasTestType.PrintGas(field, limit.Lambda.MaxLimit) + " >=" ;
                        GTResult enumResult = GasTestType.GetPassFail(data.Lambda, limit.Lambda);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult);
                        lambda_result = sResult;
                        }
                    }
                    break;
                case GasFields.PEF:
                    sValue = GasTestType.PrintGas(field, data.Pef); break;
               case GasFields.CO:
                    // CO is judged only when a maximum exists. For example, a 0.3 limit and a 0.25
                    // reading give "0.300 %" and Pass.
                    sValue = GasTestType.PrintGas(field, data.Co);
                    if (limit.Co.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, limit.Co.MaxLimit);
                        GTResult enumResult = GasTestType.GetPassFail(data.Co, limit.Co);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.CO_PPM:
                    // The value and limit are shown in ppm, but the verdict compares the percent
                    // reading with the percent limit.
                    sValue = GasTestType.PrintGas(field, Units.GasPercentToPPM(data.Co));
                    if (limit.Co.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, Units.GasPercentToPPM(limit.Co.MaxLimit));
                        GTResult enumResult = GasTestType.GetPassFail(data.Co, limit.Co);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.CO2:
                    sValue = GasTestType.PrintGas(field, data.Co2);
                    if (limit.Co2.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, limit.Co2.MaxLimit);
                        GTResult enumResult = GasTestType.GetPassFail(data.Co2, limit.Co2);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.HC:
                    // HC, NOX, CO2 and O2 follow the same pattern as CO: the value always appears,
                    // and a limit and verdict appear only when a maximum exists.
                    sValue = GasTestType.PrintGas(field, data.Hc);
                    if (limit.Hc.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, limit.Hc.MaxLimit);
                        GTResult enumResult = GasTestType.GetPassFail(data.Hc, limit.Hc);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.NOX:
                    sValue = GasTestType.PrintGas(field, data.Nox);
                    if (limit.Nox.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, limit.Nox.MaxLimit);
                        GTResult enumResult = GasTestType.GetPassFail(data.Nox, limit.Nox);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.O2:
                    sValue = GasTestType.PrintGas(field, data.O2);
                    if (limit.O2.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, limit.O2.MaxLimit);
                        GTResult enumResult = GasTestType.GetPassFail(data.O2, limit.O2);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.OIL:
                    // The value follows isMetric, but the limit below is printed with the metric
                    // default. In Fahrenheit mode the value is therefore in °F and the limit in
                    // °C.
                    sValue = GasTestType.PrintGas(field, data.Oil,true,isMetric);
                    if (limit.Oil.MinLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, limit.Oil.MinLimit);
                        GTResult enumResult;
                        // This inner test repeats the outer one, so the UNKNOWN branch cannot be
                        // reached. An oil reading below the minimum fails, and equal passes.
                        if (limit.Oil.MinLimit != GTLimit.UNDEFINED)
                        {
                            // For example, a 60 minimum fails a reading of 59 and passes 60. No
                            // maximum is checked, so any hotter reading passes.
                            if (data.Oil < limit.Oil.MinLimit)
                            {
                                enumResult = GTResult.FAIL;
                            }
                            else
                            {
                                enumResult = GTResult.PASS;
                            }
                        }
                        else
                        {
                            enumResult = GTResult.UNKNOWN;
                        }
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.RPM:
                    // If the RPM minimum is undefined, PrintGas prints it as N/A, giving text such
                    // as "N/A - 3000 rpm".
                    sValue = GasTestType.PrintGas(field, data.Rpm);
                    if (limit.Rpm.MaxLimit != GTLimit.UNDEFINED)
                    {
                        // The RPM range is shown only when a max exists. The min is printed
                        // without a unit so the unit appears once at the end.
                        sLimit = GasTestType.PrintGas(field,limit.Rpm.MinLimit,false) + " - " + GasTestType.PrintGas(field, limit.Rpm.MaxLimit, true);
                        GTResult enumResult = GasTestType.GetPassFail(data.Rpm, limit.Rpm);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.SMOKEOPACITY:
                case GasFields.DPM_OPACITY:
                    // The opacity limit is printed without its unit, so the limit cell holds a
                    // bare number.
                    sValue = GasTestType.PrintGas(field, data.Opacity.val);
                    if (limit.SmokeOpacity.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(field, limit.SmokeOpacity.MaxLimit,false);
                        GTResult enumResult = GasTestType.GetPassFail(data.Opacity.val, limit.SmokeOpacity);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.OPACITY_MEAN:
                    // The mean rows read data.Dummy as their value rather than a named reading
                    // field.
                    sValue = GasTestType.PrintGas(GasFields.OPACITY_MEAN, data.Dummy);
                    if (limit.SmokeOpacity.MaxLimit != GTLimit.UNDEFINED)
                    {
                        sLimit = GasTestType.PrintGas(GasFields.OPACITY_MEAN, limit.SmokeOpacity.MaxLimit, false);
                        // The mean uses data.Dummy as its value and is judged against the opacity
                        // limit.
                        GTResult enumResult = GasTestType.GetPassFail(data.Dummy, limit.SmokeOpacity);
                        if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                    }
                    break;
                case GasFields.ABSORPT_MEAN:
                    {
                        // Dummy is treated as an opacity and converted to absorption for display.
                        Absorption absorb=new Absorption(Opacity.ToAbsorption(data.Dummy,Units.EOPL_215_UNFILTERED));
                        sValue = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, absorb.val);
                        if (limit.SmokeOpacity.MaxLimit != GTLimit.UNDEFINED)
                        {
                            Absorption limitAbsorb = new Absorption(Opacity.ToAbsorption(limit.SmokeOpacity.MaxLimit, Units.EOPL_215_UNFILTERED));
                            sLimit = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, limitAbsorb.val, false);
                            // The mean absorption is judged in opacity terms. Only the displayed
                            // value and limit are converted to absorption.
                            GTResult enumResult = GasTestType.GetPassFail(data.Dummy, limit.SmokeOpacity);
                            if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                        }
                    }
                    break;
                
                case GasFields.SMOKEABSORPTION:
                case GasFields.DPM_ABSORP:
                    {
                        // The absorption value is derived from the stored opacity reading.
                        sValue = GasTestType.PrintGas(field, data.Opacity.ToAbsorption(Units.EOPL_215_UNFILTERED).val);
                        // The displayed value is gated on limit.Opacity, but the bounds are built
                        // from limit.SmokeOpacity.
                        if (limit.Opacity.MaxLimit != GTLimit.UNDEFINED)
                        {
                            Absorption maxlimit = (new Opacity(limit.SmokeOpacity.MaxLimit)).ToAbsorption(Units.EOPL_215_UNFILTERED);
                            Absorption minlimit = (new Opacity(limit.SmokeOpacity.MinLimit)).ToAbsorption(Units.EOPL_215_UNFILTERED);
                            // The converted bounds go into a new limit object, so the stored
                            // opacity limit is left unchanged.
                            GTLimit newLimit = new GTLimit(GasFields.ABSORPT_MEAN);
                            newLimit.MinLimit = minlimit.val;
                            newLimit.MaxLimit = maxlimit.val;
                            sLimit = GasTestType.PrintGas(field, maxlimit.val, false);
                            GTResult enumResult = GasTestType.GetPassFail(data.Opacity.ToAbsorption(Units.EOPL_215_UNFILTERED).val, newLimit);
                            if (enumResult != GTResult.UNKNOWN) { sResult = GasTypes.ToString(enumResult); }
                        }
                    }
                    break;
            }
            // Always returns true. An unlisted field leaves the title and the three placeholders.
            return true;
        }

        /// <summary>
        /// For example, with a maximum of 0.5 and no minimum, 0.5 passes and 0.51 fails.
        /// </summary>
        static public GTResult GetPassFail(float value, GTLimit limit)
        {
            GTResult result = GTResult.UNKNOWN;
            // An undefined value always gives UNKNOWN. The max limit is tested before the min
            // limit. A value exactly on either limit passes. If both limits are undefined, the
            // result stays UNKNOWN rather than PASS.
            if (value != GTLimit.UNDEFINED)
            {
                if (limit.MaxLimit != GTLimit.UNDEFINED && (value > limit.MaxLimit))
                {
                    result = GTResult.FAIL;
                }
                else if (limit.MinLimit != GTLimit.UNDEFINED && (value < limit.MinLimit))
                {
                    result = GTResult.FAIL;
                }
                else if (limit.MinLimit != GTLimit.UNDEFINED || limit.MaxLimit != GTLimit.UNDEFINED)
                {
                    result = GTResult.PASS;
                }
            }
            return result;
        }

        static public string PrintOdometer(OdometerUnit unit, int odometer)
        {
            // For example, 12345 with MILE gives "12345 mile". KM, or any unit other than MILE or
            // HOURS, gives "12345 km".
            string fieldValue = odometer.ToString();
            switch (unit)
            {
                case OdometerUnit.MILE: fieldValue += " mile"; break;
                case OdometerUnit.HOURS: fieldValue += " Hr"; break;
                default: fieldValue += " km"; break;
            }
            return fieldValue;
        }

        //-------------------
        static public string PrintGas(GasFields gastype, float value)
        {
            // Shows the unit and assumes metric.
            return PrintGas(gastype, value, true);
        }
        //-------------------
        static public string PrintGas(GasFields gastype, float value,bool showUnit)
        {
            // Assumes metric, which only matters for oil temperatures.
            return PrintGas(gastype, value, showUnit, true);
        }
        //-------------------
        static public string PrintGas(GasFields gastype, float value, bool showUnit, bool isMetric)
        {
            string strValue = "";
            string unitStr = "";

            // UNDEFINED always prints N/A. Oil and RPM also use -100 as a no-reading marker, and
            // oil above 130 is treated as out of range.
            if (value == GTLimit.UNDEFINED) { return "N/A"; }

            if (gastype == GasFields.OIL)
            {
                // For oil, -100 prints N/A while -99 prints "-99 °C".
                if (value == -100 || value > 130) { return "N/A"; }
            }
            else if (gastype == GasFields.RPM)
            {
                if (value == -100) { return "N/A"; }
            }

            switch (gastype)
            {
                case GasFields.AFR:
                    // AFR, lambda and PEF have no unit, so showUnit makes no difference for them.
                    strValue = value.ToString("0.000"); break;
                case GasFields.CO:
                    // For example, 0.4567 prints as "0.457 %". ToString uses the current culture's
                    // decimal separator.
                    strValue = value.ToString("0.000");
                    unitStr = " %"; break;
                case GasFields.CO_PPM:
                    strValue = value.ToString("0");
                    unitStr = " ppm"; break;
                case GasFields.CO2:
                    strValue = value.ToString("0.00");
                    unitStr = " %"; break;
                case GasFields.HC:
                    strValue = value.ToString("0");
                    unitStr = " ppm"; break;
                case GasFields.LAMBDA:
                    strValue = value.ToString("0.000"); break;
                case GasFields.NOX:
                    strValue = value.ToString("0");
                    unitStr = " ppm"; break;
                case GasFields.O2:
                    strValue = value.ToString("0.00");
                    unitStr = " %"; break;
                case GasFields.OIL:
                    if (isMetric)
                    {
                        // Values above 130 show as "---". The earlier check returns first, so this
                        // is only reached for values of 130 or below.
                        if (value > 130) { strValue = "---"; }
                        else strValue = value.ToString("0");
                        unitStr = " °C";
                    }
                    else
                    {
                        // In Fahrenheit mode the Celsius value is converted and then rounded to
                        // whole degrees. The 130 cut-off still applies to the Celsius value.
                        if (value > 130) { strValue = "---"; }
                        else strValue = Units.CelsiusToFahrenheit(value).ToString("0");
                        unitStr = " °F";                        
                    }

                    break;
                case GasFields.PEF:
                    strValue = value.ToString("0.000"); break;
                case GasFields.RPM:
                    strValue = value.ToString("0");
                    unitStr = " rpm"; break;
                case GasFields.SMOKEOPACITY:
                case GasFields.DPM_OPACITY:
                case GasFields.OPACITY_MEAN:
                    strValue = value.ToString("0.0");
                    unitStr = " %"; break;
                case GasFields.SMOKEABSORPTION:
                case GasFields.DPM_ABSORP:
                case GasFields.ABSORPT_MEAN:
                    strValue = value.ToString("0.00");
                    unitStr = " m" + '\u207B' + '\u00B9'; break;
                // Fields with no format here print N/A.
                default:
                    strValue = "N/A"; break;
            }

            // Callers pass showUnit as false when building ranges, so the unit appears only once,
            // after the upper bound.
            if (showUnit) { strValue += unitStr; }

            return strValue;
        }

        /// <summary>
        /// Returns one HTML table string for most methods. The combo path returns an empty string
        /// and delivers its gas and smoke tables through the two ref arguments, which the other
        /// paths leave untouched.
        /// </summary>
        public string GenerateHtmlReport(GasSettings settings,
        ref string gasResult, ref string smokeResult)
        {
            // Only Metric counts as metric, and any other units setting prints oil in Fahrenheit.
            bool isMetric = (settings.units == UnitType.Metric) ? true : false;
            // A PC-based procedure goes to the combo layout for every method except smoke.
            if (Procedure == GTProcedure.PCBased && Method != GTMethod.SmokeTest)
            {
                // The combo layout returns an empty string. Its output comes back through
                // gasResult and smokeResult.
                return GenerateHtmlResultsCombo(settings, ref gasResult, ref smokeResult);
            }

            switch (Method)
            {
                case GTMethod.EuropeanVosa: return GenerateHtmlResultsEU(isMetric);
                case GTMethod.AustralianBasic: return GenerateHtmlResultsAUS(isMetric);
                case GTMethod.SmokeTest: return GenerateHtmlResultsSMOKE(settings, isMetric);
                case GTMethod.Combo: return GenerateHtmlResultsCombo(settings,
                    ref gasResult, ref smokeResult);
                // Unknown methods give an empty report.
                default: return "";
            }
        }
        // ---------------------
        private string GenerateHtmlResultsAUS(bool isMetric)
        {
            // Builds an oil row, then fast idle and idle gas rows, under a heading fixed as
            // Catalyst Test.
            string strBegin, strEnd, sResult;
            string beginHtml =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td>&nbsp;</td>
<td><b>Description</b></td>
<td align=center><b>Limits</b></td>
<td align=center><b>Obtained Value</b></td>
<td align=center><b>Result</b></td></tr>
";
            strBegin = beginHtml;

            string endHtml =@"</table>
";
        
            strEnd = endHtml;
            sResult =  "<b>Catalyst Test</b><br><br>";

            // The oil limit shown here is always 60 °C, whatever the stored limits say.
            string sLimit = GasTestType.PrintGas(GasFields.OIL, 60.0f, true, isMetric);
            string strOilTemp;
            string tickBox = "";
            // Above 130 the oil cell shows "--" with no tick, instead of going through PrintGas.
            if (this.Meas.FastIdle1Data.Oil > 130)
                {
                    strOilTemp = "--";
                    tickBox = "";
                }
                else
                {
                    strOilTemp = GasTestType.PrintGas(GasFields.OIL, Meas.FastIdle1Data.Oil, true, isMetric);
                    // The tick reads OK at 60 °C or more and stays blank below that.
                    if (Meas.FastIdle1Data.Oil >= 60.0)
                    tickBox = "OK";
                }

                sResult = sResult + "<tr><td><b>Oil Temperature</b></td> <td></td> <td align=center>" + sLimit
                    + "</td> <td align=center>" + strOilTemp + "</td> <td align=center>" + tickBox + "</td></tr>\r\n";


                string tmpTitle = Config.GetFastIdleTitle();

                sResult = sResult + "<tr><td><b>" + tmpTitle + " Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";

                sResult += GenHtmlFieldCode(GasFields.RPM, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.HC, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.CO2, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.O2, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                // NOx rows appear only for a five gas meter.
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                {
                    sResult += GenHtmlFieldCode(GasFields.NOX, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                }
                sResult += GenHtmlFieldCode(GasFields.LAMBDA, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.AFR, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult = sResult + "<tr><td><b>Idle Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
                sResult += GenHtmlFieldCode(GasFields.RPM, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.HC, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.CO2, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.O2, this.Meas.IdleData, this.Limits.Idle);
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                {
                    sResult += GenHtmlFieldCode(GasFields.NOX, this.Meas.IdleData, this.Limits.Idle);
                }
                sResult += GenHtmlFieldCode(GasFields.LAMBDA, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.AFR, this.Meas.IdleData, this.Limits.Idle);

                sResult = sResult + "<tr></tr>";
                // GetResultOverall gets false here. The combo layout passes true when lambda is
                // shown.
                sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";

            return strBegin + sResult + strEnd;

           
        } // GenerateHtmlResultsAUS


        // -------------------------------------------------------
        private string GenerateHtmlResultsCombo(GasSettings settings, ref string gasResult,
            ref string smokeResult)
        {
            string strBegin, strEnd;
            string sResult;
            // Builds separate gas and smoke tables. The gas table covers idle and then fast idle
            // for gas methods, and the smoke table covers the ATQ number and the smoke rows.
            // Lambda and ATQ outcomes found while building are written back into Results and
            // ATQResult.
            bool isMetric = (settings.units == UnitType.Metric) ? true : false;
            SmokeUnit smokeUnit = settings.unitSmoke;
            GTGasData idleData;
            string beginHtml =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td>&nbsp;</td>
<td><b>Description</b></td>
<td align=center><b>Limits</b></td>
<td align=center><b>Obtained Value</b></td>
<td align=center><b>Result</b></td></tr>
";
            strBegin = beginHtml;

            // ------- compute min oil temp limit based on fastidle and idle
            float limit = this.Limits.FastIdle.Oil.MinLimit;
            // For example, an undefined fast idle minimum and an idle minimum of 70 give 70. If
            // both are undefined, the limit is 60.
            if (limit == GTLimit.UNDEFINED)
            {
                limit= this.Limits.Idle.Oil.MinLimit;
                if (limit == GTLimit.UNDEFINED)
                {
                    limit = 60.0f;
                }
            }

            string sFormatLimit = GasTestType.PrintGas(GasFields.OIL, limit, true, isMetric);
            //-------
            string endHtml =@"</table>
";
            strEnd = endHtml;

            string strOilTemp,tickBox="";
            if (this.Meas.FastIdle1Data.Oil > 130)
            {
                strOilTemp = "--";
                tickBox = "";
            }
            else
            {
                strOilTemp = GasTestType.PrintGas(GasFields.OIL, Meas.FastIdle1Data.Oil, true, isMetric);
                if (Meas.FastIdle1Data.Oil >= limit)
                    tickBox = "OK";
            }

            sResult =  "";
            // The gas table is built only for these methods. For any other method sResult stays
            // empty, and gasResult ends up empty.
            if (Method == GTMethod.AustralianBasic || Method == GTMethod.EuropeanVosa || Method == GTMethod.Combo)
            {
                idleData = this.Meas.IdleData;
                // AU builds report the idle phase from InitData, matching how Calculate judges
                // idle there.
                if (AutoGasLib.Config.IsBuildAU())
                    idleData = this.Meas.InitData;

                // idle test
                sResult = sResult + "<tr><td><b>Idle Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
                // Each phase starts with its own oil row, judged against that phase's limits.
                sResult += GenHtmlFieldCode(GasFields.OIL, idleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.RPM, idleData, this.Limits.Idle);
                // coAsPpm swaps the CO row for the ppm form, but the verdict is still taken from
                // percent values.
                if (settings.coAsPpm)
                {
                    sResult += GenHtmlFieldCode(GasFields.CO_PPM, idleData, this.Limits.Idle);
                }
                else
                {
                    sResult += GenHtmlFieldCode(GasFields.CO, idleData, this.Limits.Idle);
                }
                sResult += GenHtmlFieldCode(GasFields.HC, idleData, this.Limits.Idle);
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                {
                    sResult += GenHtmlFieldCode(GasFields.NOX, idleData, this.Limits.Idle);
                }
                if (settings.reportShowLambda)
                {
                    lambda_result = null;
                    sResult += GenHtmlFieldCode(GasFields.LAMBDA, idleData, this.Limits.Idle);

                    // lambda_result is a static field set by GenFieldValues during the
                    // GenHtmlFieldCode call just above. It must be read after that call. It is
                    // cleared before that call, so it stays null when the current lambda limits
                    // are undefined.
                    if (lambda_result != null)
                    {
                        lambdaResult = lambda_result.ToString();
                        if (lambdaResult == "Fail")
                        {
                            // A lambda fail in the report changes the stored overall result, so
                            // building the report also changes the test's outcome.
                            this.Results.Overall = GTResult.FAIL;
                        }
                    }
                }
                // AFR is shown only when the setting asks for it, and it never gets a verdict.
                if (settings.reportShowAfr)
                {
                    sResult += GenHtmlFieldCode(GasFields.AFR, idleData, this.Limits.Idle);
                }
                sResult += GenHtmlFieldCode(GasFields.O2, idleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.CO2, idleData, this.Limits.Idle);

                // FastIdle test Start
                string fastIdleTxt;
                // The setting only changes the label. The same fast idle data is used either way.
                if (settings.chkOptStallOrFastIdle)
                    fastIdleTxt = "Fast Idle";
                else fastIdleTxt="Stall";
                sResult = sResult + "<tr><td><b>" + fastIdleTxt + " Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";

                sResult += GenHtmlFieldCode(GasFields.OIL, Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.RPM, Meas.FastIdle1Data, this.Limits.FastIdle);
                if (settings.coAsPpm)
                {
                    sResult += GenHtmlFieldCode(GasFields.CO_PPM, Meas.FastIdle1Data, this.Limits.FastIdle);
                }
                else
                {
                    sResult += GenHtmlFieldCode(GasFields.CO, Meas.FastIdle1Data, this.Limits.FastIdle);
                }
                sResult += GenHtmlFieldCode(GasFields.HC, Meas.FastIdle1Data, this.Limits.FastIdle);
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                {
                    sResult += GenHtmlFieldCode(GasFields.NOX, Meas.FastIdle1Data, this.Limits.FastIdle);
                }
                if (settings.reportShowLambda)
                {
                    lambda_result = null;
                    sResult += GenHtmlFieldCode(GasFields.LAMBDA, Meas.FastIdle1Data, this.Limits.FastIdle);
                    if (lambda_result != null)
                    {
                        lambdaResult = lambda_result.ToString();
                        if (lambdaResult == "Fail")
                        {
                            this.Results.Overall = GTResult.FAIL;
                        }
                    }
                }
                if (settings.reportShowAfr)
                {
                    sResult += GenHtmlFieldCode(GasFields.AFR, Meas.FastIdle1Data, this.Limits.FastIdle);
                }
                sResult += GenHtmlFieldCode(GasFields.O2, Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.CO2, Meas.FastIdle1Data, this.Limits.FastIdle);
                //FastIdle test Ends

               
                sResult = sResult + "<tr></tr>";
                // With lambda shown, the overall cell comes from GetResultOverall with its second
                // argument set to true.
                if (settings.reportShowLambda)
                {
                    sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, true) + "</b></td></tr>\r\n";
                }
                else
                    sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";
            }
            // gasResult is always reset, and it stays empty when no gas rows were built.
            gasResult = "";
            if (sResult.Length > 0)
            {
                gasResult = strBegin + sResult + strEnd;
            }
            // ------------
            sResult = "";
            if (Method == GTMethod.SmokeTest || Method == GTMethod.Combo)
            {
                // compute atq number
                float atq_limit = Limits.Idle.ATQ.MaxLimit;

                if (atq_limit == GTLimit.UNDEFINED)
                {
                    tickBox = "No limits defined";
                }
            
                double atq_value=0.0;

                // This weights the idle mean by 40 and the fast idle mean by 20 over 60, so idle
                // counts for two thirds. For example, idle 10 and fast idle 16 give (400 + 320) /
                // 60 = 12 before the linear scaling below.
                atq_value = (40f * Meas.IdleData.MeanSmoke + 20f * Meas.FastIdle1Data.MeanSmoke) / 60f;
                // The same linear scaling of smoke opacity is used in Calculate,
                // GenerateHtmlResultsSMOKE_Detailed and appendSmokeTestResultLines. If you change
                // it here, change it in all of them or the reports will disagree.
                atq_value = (2.1489361702127659574468085106383 * atq_value) + 0.4595744680851063829787234042553;
          
                // ATQNumber keeps the bare one-decimal value here, without a unit, unlike in the
                // detailed smoke report.
                ATQNumber = atq_value.ToString("0.0");
                // From here on sFormatLimit holds the formatted ATQ value, not a limit.
                sFormatLimit = atq_value.ToString("0.0");
                // The comparison is strict, so a value equal to the limit fails. When the limit is
                // UNDEFINED, the result is UNKNOWN.
                if (atq_limit == GTLimit.UNDEFINED)
                {
                    this.ATQResult = GTResult.UNKNOWN;
                    this.Results.Idle.ATQ = GTResult.UNKNOWN;
                    this.Results.FastIdle.ATQ = GTResult.UNKNOWN;
                }
                else if (atq_value < atq_limit) // pass
                {
                    tickBox = "Pass";
                    this.ATQResult = GTResult.PASS;
                    this.Results.Idle.ATQ = GTResult.PASS;
                    this.Results.FastIdle.ATQ = GTResult.PASS;
                }
                else
                {
                    tickBox = "Fail";
                    this.ATQResult = GTResult.FAIL;
                    this.Results.Idle.ATQ = GTResult.FAIL;
                    this.Results.FastIdle.ATQ = GTResult.FAIL;
                }
                // Records whose original version is 3 show N/A for the ATQ value.
                if (this.TestParam.originalVersion == 3)
                {
                    // Only exactly 3 gives N/A here, while the detailed smoke report uses 3 or
                    // lower.
                    sFormatLimit = "N/A";
                }
                else
                {
                    sFormatLimit = sFormatLimit + " mg/m³";
                }

                // With no ATQ limit the row says that no limit is defined.
                if (settings.reportShowATQ)
                {
                    if (atq_limit == GTLimit.UNDEFINED)
                    {
                        // With no limit, both the limit cell and the result cell read "No limit
                        // defined".
                        sResult = sResult + "<tr><td><b>ATQ Number</b></td> <td></td> <td align=center>" +
                            "No limit defined" +
                            "</td> <td align=center>" + sFormatLimit + "</td> <td align=center>" + "No limit defined" + "</td></tr>\r\n";
                    }
                    else
                    {
                        // The limit is printed with default float formatting, while the value uses
                        // one decimal.
                        sResult = sResult + "<tr><td><b>ATQ Number</b></td> <td></td> <td align=center>" +
                        atq_limit.ToString() + " mg/m³" +
                            "</td> <td align=center>" + sFormatLimit + "</td> <td align=center>" + tickBox + "</td></tr>\r\n";
                    }
                }
       
                // An empty limit set makes the peak row show its value without a limit or verdict.
                // Only the mean row is judged.
                GTGasDataLimit zeroLimit= new GTGasDataLimit();
	            // The idle smoke rows always use IdleData, even in AU builds where the gas rows
	            // above used InitData.
	            idleData = this.Meas.IdleData;
                sResult = sResult + "<tr><td><b>Idle Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
                // The smoke unit setting picks opacity or absorption rows. Only the mean row gets
                // a limit and a verdict.
                if (smokeUnit == SmokeUnit.Opacity)
                {
                    sResult += GenHtmlFieldCode(GasFields.SMOKEOPACITY, idleData, zeroLimit);
                    sResult += GenHtmlFieldCode(GasFields.OPACITY_MEAN, idleData, this.Limits.Idle);
                }
                else
                {
                    sResult += GenHtmlFieldCode(GasFields.SMOKEABSORPTION, idleData, zeroLimit);
                    sResult += GenHtmlFieldCode(GasFields.ABSORPT_MEAN, idleData, this.Limits.Idle);
                }

                // determing fast idle title
                string fastIdleTxt;
                if (settings.chkOptStallOrFastIdle)
                    fastIdleTxt = "Fast Idle";
                else 
                    fastIdleTxt = "Stall";
                sResult = sResult + "<tr><td><b>" + fastIdleTxt + " Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
                 
                if (smokeUnit == SmokeUnit.Opacity)
                {
                    sResult += GenHtmlFieldCode(GasFields.SMOKEOPACITY, Meas.FastIdle1Data, zeroLimit);
                    sResult += GenHtmlFieldCode(GasFields.OPACITY_MEAN, Meas.FastIdle1Data, this.Limits.FastIdle);
                    
                }
                else
                {
                    sResult += GenHtmlFieldCode(GasFields.SMOKEABSORPTION, Meas.FastIdle1Data, zeroLimit);
                    sResult += GenHtmlFieldCode(GasFields.ABSORPT_MEAN, Meas.FastIdle1Data, this.Limits.FastIdle);
                    
                }
                // The second fast idle section appears only when that run is marked valid.
                if (Meas.FastIdle2Data.IsValid == 1)
                {
                    sResult = sResult + "<tr><td><b>" + fastIdleTxt + " Test 2</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
                    if (smokeUnit == SmokeUnit.Opacity)
                    {
                        sResult += GenHtmlFieldCode(GasFields.SMOKEOPACITY, Meas.FastIdle2Data, zeroLimit);
                        sResult += GenHtmlFieldCode(GasFields.OPACITY_MEAN, Meas.FastIdle2Data, this.Limits.FastIdle);
                    }
                    else
                    {
                        sResult += GenHtmlFieldCode(GasFields.SMOKEABSORPTION, Meas.FastIdle2Data, zeroLimit);
                        sResult += GenHtmlFieldCode(GasFields.ABSORPT_MEAN, Meas.FastIdle2Data, this.Limits.FastIdle);
                    }
                }

                sResult = sResult + "<tr></tr>";
                sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";
            }
            // smokeResult is always reset, and it stays empty when no smoke rows were built.
            smokeResult = "";
            if (sResult.Length > 0)
            {
                smokeResult = strBegin + sResult + strEnd;
            }
            // ------------
            return "";
        } // GenerateHtmlResultsCombo


        // -------------------------------------------------------
        private string GenerateHtmlResultsSMOKE(GasSettings settings, bool isMetric)
        {
            
            // Smoke reports always use the detailed layout.
            return GenerateHtmlResultsSMOKE_Detailed(settings, isMetric);
        }

        // ------------------------
        private string GenerateHtmlResultsSMOKE_Visual(bool isMetric)
        {
            // A four-column table with one row per visual check and an overall row. NONE shows
            // Pass, UNDEF shows a dash, and any other answer shows the stored verdict.
            string strBegin =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td><b>Inspection</b></td>
<td><b>Description</b></td>
<td align=center><b>Value</b></td>
<td align=center><b>Result</b></td></tr>
";
            string strEnd = 
@"</table>
";
            string sResult = "<b>Visual Smoke Test</b>";
            // The procedure name follows the heading in italics.
            sResult = sResult + " <i>" + GasTypes.GetProcedureType(this) + "</i>";
            sResult += " ";
            sResult += "<br><br>";

            GTSmokeType smokeVal1 = this.SmokeCheck1;
            GTSmokeType smokeVal2 = this.SmokeCheck2;
            string tickBox;

            if (smokeVal1 == GTSmokeType.NONE)
            {
                tickBox = GasTypes.ToString(GTResult.PASS);
            }
            else if (smokeVal1 == GTSmokeType.UNDEF)
            {
                tickBox = "-";
            }
            else
            {
                tickBox = GasTypes.ToString(this.Results.SmokeLevel);
            }
            sResult = sResult + "<tr><td><b>Visual Smoke</b></td><td>Check 1</td> <td align=center>"
                + GasTypes.ToString(smokeVal1)
                + "</td> <td align=center>" + tickBox + "</td></tr>\r\n";

            if (smokeVal2 == GTSmokeType.NONE)
            {
                tickBox = GasTypes.ToString(GTResult.PASS);
            }
            else if (smokeVal2 == GTSmokeType.UNDEF)
            {
                tickBox = "-";
            }
            else
            {
                tickBox = GasTypes.ToString(this.Results.SmokeLevel2);
            }
            sResult = sResult + "<tr><td><b> </b></td><td>Check 2</td> <td align=center>"
                + GasTypes.ToString(smokeVal2)
              + "</td> <td align=center>" + tickBox + "</td></tr>\r\n";
            sResult=sResult+"<tr></tr>";
            sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";

            return strBegin + sResult + strEnd;
        }

        // ------------------------
        private string GenerateHtmlResultsSMOKE_Detailed(GasSettings settings, bool isMetric)
        {
            string strBegin, sResult, tickBox;
            // The smoke unit setting picks the column header and which value each row prints.
            SmokeUnit unit = settings.unitSmoke;
            if (unit == SmokeUnit.Absorption)
            {
                strBegin =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td><b>Index</b></td>
<td><b>Absorption (k)</b></td>
<td align=center><b>Limits</b></td>
<td align=center><b>Result</b></td></tr>
";
            }
            else
            {
                strBegin =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td><b>Index</b></td>
<td><b>Opacity (%)</b></td>
<td align=center><b>Limits</b></td>
<td align=center><b>Result</b></td></tr>
";
            }
            string strEnd =
@"</table>
";
            sResult = "<b>Smoke Test</b>";

            sResult = sResult + " <i>" + GasTypes.GetProcedureType(this) + "</i>";
            sResult += " ";
            sResult += "<br><br>";

            // A correlation test adds a note line under the heading.
            if (this.correlation == GTCorrelationMode.SmokeCorrelation)
            {
                sResult += "<i>Correlation test report</i><br><br>";
            }

            string limitsAbsorption, limitsOpacity, absorption, opacity;
            // The displayed absorption limit is derived from the opacity limit, not from the
            // stored absorption limit.
            float absorbVal=(float)(Units.GetAbsorption(Limits.FastIdle.Opacity.MaxLimit, Units.EOPL_215_UNFILTERED));
            // Both limit texts include their units and are the same on every row.
            limitsAbsorption=GasTestType.PrintGas(GasFields.ABSORPT_MEAN,absorbVal,true);
            limitsOpacity=GasTestType.PrintGas(GasFields.OPACITY_MEAN, Limits.FastIdle.Opacity.MaxLimit, true);
            string strIndex;
            // Readings run to SmokeAbsorption.Count and also index SmokeOpacity.SmokeItems, so
            // both arrays must be filled to that count.
            int len = Meas.SmokeAbsorption.Count;
            for (int i = 0; i < len; i++)
            {
                strIndex = System.Convert.ToString(i + 1);
                absorption = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, Meas.SmokeAbsorption.SmokeItems[i], true);
                opacity = GasTestType.PrintGas(GasFields.OPACITY_MEAN, Meas.SmokeOpacity.SmokeItems[i], true);
                // Per-reading rows leave the result cell empty, so only the ATQ row below can show
                // a verdict.
                tickBox = "";
                if (unit == SmokeUnit.Absorption)
                {                   
                    sResult = sResult + "<tr><td><b>" + strIndex + "</b></td><td>" + absorption + "</td> <td align=center>" + limitsAbsorption
                      + "</td>  <td align=center>" + tickBox + "</td></tr>\r\n";
                }
                else
                {
                    sResult = sResult + "<tr><td><b>" + strIndex + "</b></td><td>" + opacity + "</td> <td align=center>" + limitsOpacity
                    + "</td>  <td align=center>" + tickBox + "</td></tr>\r\n";
                }
            }
            // A spacer row separates the readings from the summary rows.
            sResult += "<tr><td>&nbsp;</td><td>&nbsp;</td> <td align=center>&nbsp;</td>  <td align=center>&nbsp;</td></tr>\r\n";
            // Mean and drift rows appear for PASS, FAIL and VOID. VOID then skips them through the
            // inner check.
            bool passOrVoid = Results.Overall == GTResult.PASS || Results.Overall == GTResult.FAIL || Results.Overall == GTResult.VOID;
            if (passOrVoid)
            {
                // The mean drift is stored as an opacity and is converted to absorption here so it
                // can be subtracted from the mean absorption.
                float zeroVal = (float)Units.GetAbsorption(Meas.SmokeZeroVal.MeanSmoke, Units.EOPL_215_UNFILTERED);
                float meanSmokeVal = Meas.SmokeAbsorption.MeanSmoke;
                // The mean drift is subtracted only when exactly 6 readings were taken. A negative
                // result is clamped to 0.
                if (Meas.SmokeAbsorption.Count == 6)
                {
                    // For example, with six readings, a mean absorption of 1.20 and a drift of
                    // 0.15 give 1.05. With five readings the mean stays 1.20.
                    meanSmokeVal = meanSmokeVal - zeroVal;
                }
                if (meanSmokeVal < 0) { meanSmokeVal = 0f; }
                strIndex = "Mean value";
                absorption = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, meanSmokeVal, true);
                // The opacity mean is printed without any drift correction.
                opacity = GasTestType.PrintGas(GasFields.OPACITY_MEAN, Meas.SmokeOpacity.MeanSmoke, true);
                tickBox = "";
                if (Results.Overall != GTResult.VOID)
                {
                    if (unit == SmokeUnit.Absorption)
                    {
                        sResult = sResult + "<tr><td><b>" + strIndex + "</b></td><td>" + absorption + "</td> <td align=center>" + limitsAbsorption + "</td>  <td align=center>" + tickBox + "</td></tr>\r\n";

                    }
                    else
                    {
                        sResult = sResult + "<tr><td><b>" + strIndex + "</b></td><td>" + opacity + "</td> <td align=center>" + limitsOpacity + "</td>  <td align=center>" + tickBox + "</td></tr>\r\n";

                    }

                    // The drift absorption is formatted directly rather than through PrintGas.
                    absorption=zeroVal.ToString("0.00") + " m" + '\u207B' + '\u00B9';

                    // The "00.0" format pads to two integer digits, so a drift of 0.5 prints as
                    // 00.5 %.
                    opacity = Meas.SmokeZeroVal.MeanSmoke.ToString("00.0") + " %";

                    if (unit == SmokeUnit.Absorption)
                    {
                        sResult = sResult + "<tr><td><b>Zero Drift</b></td><td>" + absorption + "</td> <td align=center> </td>  <td align=center> </td></tr>\r\n";
                    }
                    else
                    {
                        sResult = sResult + "<tr><td><b>Zero Drift</b></td><td>" + opacity + "</td> <td align=center> </td>  <td align=center> </td></tr>\r\n";

                    }

                    float atq_limit = Limits.Idle.ATQ.MaxLimit;
                    double atq_value = 0.0;
                    // For example, a mean opacity of 20 gives about 43.4.
                    atq_value = (2.1489361702127659574468085106383 * Meas.SmokeOpacity.MeanSmoke)
                            + 0.4595744680851063829787234042553;
                    ATQNumber = atq_value.ToString("0.0");
                    if (atq_limit == GTLimit.UNDEFINED)
                    {
                        this.ATQResult = GTResult.UNKNOWN;
                        this.Results.Idle.ATQ = GTResult.UNKNOWN;
                        this.Results.FastIdle.ATQ = GTResult.UNKNOWN;
                    }
                    else if (atq_value < atq_limit) // pass
                    {

                        tickBox = "Pass";
                        this.ATQResult = GTResult.PASS;
                        this.Results.Idle.ATQ = GTResult.PASS;
                        this.Results.FastIdle.ATQ = GTResult.PASS;
                    }
                    else
                    {
                        tickBox = "Fail";
                        this.ATQResult = GTResult.FAIL;
                        this.Results.Idle.ATQ = GTResult.FAIL;
                        this.Results.FastIdle.ATQ = GTResult.FAIL;
                    }
                    // Records from original version 3 or earlier show the ATQ number as N/A.
                    if (this.TestParam.originalVersion <= 3)
                    {                        
                        // This overwrites the value stored in ATQNumber, not only the text printed
                        // here.
                        this.ATQNumber = "N/A";
                    }
                    else
                    {
                        ATQNumber += " mg/m³";
                    }
                    if (settings.reportShowATQ)
                    {
                        if (Results.Overall != GTResult.VOID)
                        {
                            if (atq_limit == GTLimit.UNDEFINED)
                            {
                                // With no limit, the verdict cell also reads "No limits defined".
                                sResult = sResult + "<tr><td><b>ATQ Number</b></td><td>" + ATQNumber + "</td> <td align=center>" +
                                    "No limits defined" +
                                    "</td>  <td align=center>" + "No limits defined" + "</td></tr>\r\n";
                            }
                            else if (tickBox == "Fail")
                            {
                                // An ATQ failure changes the stored overall result to FAIL, and
                                // the overall row below then shows it.
                                this.Results.Overall = GTResult.FAIL;
                                sResult = sResult + "<tr><td><b>ATQ Number</b></td><td>" + ATQNumber + "</td> <td align=center>" +
                                atq_limit.ToString() + " mg/m³"
                                    + "</td>  <td align=center>" + tickBox + "</td></tr>\r\n";
                            }
                            else
                            {
                                sResult = sResult + "<tr><td><b>ATQ Number</b></td><td>" + ATQNumber + "</td> <td align=center>" +
                                atq_limit.ToString() + " mg/m³"
                                    + "</td>  <td align=center>" + tickBox + "</td></tr>\r\n";
                            }
                        }
                        else // void results
                        {
                            sResult = sResult + "<tr><td><b>ATQ Number</b></td><td>" + ATQNumber + "</td> <td align=center>" +
                            atq_limit.ToString() + " mg/m³" +
                                "</td>  <td align=center>" + tickBox + "</td></tr>\r\n";
                        }
                    }
                }              
                
            }

            sResult = sResult + "<tr></tr>";
            // The overall row reflects any ATQ failure applied above.
            sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";

            if (this.TempCheckMethod != GTTempCheckType.SENSOR)
            {
                sResult += "<br>No engine temperature taken.<br><br>\r\n";
            }
            else
            {
                float oilEndTemp = Meas.OilTempFinalValue;
                // The printed oil temperature is limited to the range from the fast idle minimum
                // up to 110 °C. The raw value is still used for the below-80 note.
                if (oilEndTemp < Limits.FastIdle.Oil.MinLimit) oilEndTemp = Limits.FastIdle.Oil.MinLimit;
                // For example, with a minimum of 60, a final reading of 45 prints as 60 and one of
                // 115 prints as 110.
                if (oilEndTemp > 110.0) oilEndTemp = 110.0f;
                sResult = sResult + "<br>Oil Temperature: " + oilEndTemp.ToString("0") + " deg C<br><br>\r\n";
            }
            // The below-80 note checks the raw, unclamped reading and appears only for a failed
            // test measured by sensor.
            if (Results.Overall == GTResult.FAIL && TempCheckMethod == GTTempCheckType.SENSOR && Meas.OilTempFinalValue < 80)
            {
                sResult += "<br>Temperature < 80 degC <br><br>\r\n";
            }

            return strBegin + sResult + strEnd;
        }

        // -------------------------------------------------------
        private string GenerateHtmlResultsEU(bool isMetric)
        {
            // Each EU procedure has its own layout, and any other procedure gives an empty report.
            switch (Procedure)
            {
                case GTProcedure.Visual: return GenerateHtmlEUVisual(isMetric);
                case GTProcedure.NonCatalyst: return GenerateHtmlEUNonCatalyst(isMetric);
                case GTProcedure.BasicEmissionTest: return GenerateHtmlEUBasicEmissionTest(isMetric);
                case GTProcedure.Catalyst: return GenerateHtmlEUCatalyst(isMetric);
                default: return "";
            }
        }
        // --------------
        private string GenerateHtmlEUVisual(bool isMetric)
        {
            string strBegin, strEnd;

            // A three-column table showing each answer and its verdict, with no limit column.
            strBegin =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td>&nbsp;</td>
<td><b>Description</b></td>
<td align=center><b>Result</b></td></tr>
";
            strEnd =
@"</table>
";
            string sResult = "<b>Non-catalyst equipped vehicle (Visual Check)</b><br><br>";
            // The idle speed row shows the examiner's answer and its verdict side by side.
            sResult = sResult + "<tr><td><b>Idle Speed:</b></td><td>" + GasTypes.ToString(IdleSpeedCheck) + "</td> <td align=center>" + GasTypes.ToString(this.Results.IdleSpeed) + "</td></tr>\r\n";
            sResult = sResult + "<tr><td><b>Smoke Level:</b></td><td>" + GasTypes.ToString(SmokeCheck1) + "</td><td align=center>" + GasTypes.ToString(this.Results.SmokeLevel) + "</td></tr>\r\n";
            sResult = sResult + "<tr></tr>";
            sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";

            return strBegin + sResult + strEnd;
        } // GenerateHtmlEUVisual


        // ---------------
        private string GenerateHtmlEUNonCatalyst(bool isMetric)
        {
            string strBegin, strEnd;

            strBegin =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td>&nbsp;</td>
<td><b>Description</b></td>
<td align=center><b>Limits</b></td>
<td align=center><b>Obtained Value</b></td>
<td align=center><b>Result</b></td></tr>
";
            strEnd =
@"</table>
";
            // Idle CO and HC rows come first, then the visual idle speed and smoke rows with "--"
            // as their limit.
            string sResult = "<b>Non-Catalyst equipped vehicle (Metered Check)</b><br><br>";
            sResult += "<tr><td><b>Result</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
            sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.IdleData, this.Limits.Idle);
            sResult += GenHtmlFieldCode(GasFields.HC, this.Meas.IdleData, this.Limits.Idle);

            sResult = sResult + "<tr><td><b> </b></td><td>Idle Speed</td><td align=center>--</td><td align=center>" + GasTypes.ToString(IdleSpeedCheck) + "</td><td align=center>" + GasTypes.ToString(this.Results.IdleSpeed) + "</td></tr>\r\n";
            sResult = sResult + "<tr><td><b> </b></td><td>Smoke Level</td><td align=center>--</td><td align=center>" + GasTypes.ToString(SmokeCheck1) + "</td><td align=center>" + GasTypes.ToString(this.Results.SmokeLevel) + "</td></tr>\r\n";
            sResult = sResult + "<tr></tr>";
            sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";

            return strBegin + sResult + strEnd;

        } // GenerateHtmlEUNonCatalyst
        // ----------------------------
        private string GenerateHtmlEUBasicEmissionTest(bool isMetric)
        {
            string strBegin =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td>&nbsp;</td>
<td><b>Description</b></td>
<td align=center><b>Limits</b></td>
<td align=center><b>Obtained Value</b></td>
<td align=center><b>Result</b></td></tr>
";
            string strEnd =
@"</table>
";
            // The report notes manual temperature or engine speed observation in italics before
            // the table rows.
            string sResult = "<b>Basic Emission Test</b><br><br>";


            if (this.TempCheckMethod != GTTempCheckType.SENSOR)
            {
                sResult = sResult + "<i>Engine temperature measurement by manual observation of '" 
                    + GasTypes.ToString(this.TempCheckMethod) + "'<i><br><br>";
            }
            // IsRpmManual counts Unknown as manual, so an unset RPM source also adds this note.
            if (this.IsRpmManual())
            {
                sResult = sResult + "<i>Engine speed measurement by manual observation (" 
                    + GasTypes.ToString(this.RpmSource) + ")<i><br><br>";
            }

            // FastIdle Test -----
            sResult = sResult + "<tr><td><b>" + Config.GetFastIdleTitle() + " Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";


            // Fast idle shows RPM, CO, HC and lambda, and natural idle shows RPM and CO.
            sResult += GenHtmlFieldCode(GasFields.RPM, this.Meas.FastIdle1Data, this.Limits.FastIdle);
            sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.FastIdle1Data, this.Limits.FastIdle);
            sResult += GenHtmlFieldCode(GasFields.HC, this.Meas.FastIdle1Data, this.Limits.FastIdle);
            sResult += GenHtmlFieldCode(GasFields.LAMBDA, this.Meas.FastIdle1Data, this.Limits.FastIdle);

            sResult = sResult + "<tr><td><b>Natural Idle Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
            sResult += GenHtmlFieldCode(GasFields.RPM, this.Meas.IdleData, this.Limits.Idle);
            sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.IdleData, this.Limits.Idle);

            sResult = sResult + "<tr></tr>";
            sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";

            return strBegin + sResult + strEnd;
        } // GenerateHtmlEUBasicEmissionTest
        // ------------------
        private string GenerateHtmlEUCatalyst(bool isMetric)
        {
            string strBegin, strEnd;

            strBegin =
@"<table border=""0"" width=""100%"" style='font-size:9.0pt;mso-bidi-font-size:10.0pt;font-family:Tahoma'>
<tr bgcolor='#CCCCCC'>
<td>&nbsp;</td>
<td><b>Description</b></td>
<td align=center><b>Limits</b></td>
<td align=center><b>Obtained Value</b></td>
<td align=center><b>Result</b></td></tr>
";
            strEnd =
@"</table>
";
            // The catalyst layout adds an oil row with a fixed limit, every gas reading for each
            // run, and a second fast idle section when that run is valid.
            string sResult = "<b>Catalyst equipped vehicle with closed loop control</b><br><br>";
            if (this.IsRpmManual())
            {
                sResult += "<b><i>Engine speed measurement was by-passed</i></b><br><br>";
            }
            if (this.TempCheckMethod != GTTempCheckType.SENSOR)
            {
                sResult = sResult + "<b><i>Engine oil temperature measurement was by-passed</i></b><br><br>";

            }


            string sLimit;
            string sOilTemp = "";
            string tickBox = "";
            if (Procedure != GTProcedure.Visual)
            {
                // The limit is fixed at 60 °C in the chosen units rather than read from Limits.
                sLimit = GasTestType.PrintGas(GasFields.OIL, 60.0f, true, isMetric);

                // With a sensor, the tick reads OK at 60 or above and "--" below. Without one, the
                // oil cell is "--" and the tick cell shows the manual method name.
                if (TempCheckMethod == GTTempCheckType.SENSOR)
                {
                    sOilTemp = GasTestType.PrintGas(GasFields.OIL, Meas.FastIdle1Data.Oil, true, isMetric);
                    if (Meas.FastIdle1Data.Oil >= 60.0)
                        {
                            tickBox = "OK";
                        }
                        else tickBox="--";
                }
                else
                {
                    sOilTemp = "--";
                    tickBox = GasTypes.ToString(this.TempCheckMethod);
                }

                sResult = sResult + "<tr><td><b>Oil Temperature</b></td> <td></td> <td align=center>" + sLimit
                    + "</td> <td align=center>" + sOilTemp + "</td> <td align=center>" + tickBox + "</td></tr>\r\n";
            }
            if (Procedure == GTProcedure.BasicEmissionTest || Procedure == GTProcedure.Catalyst)
            {

                sResult = sResult + "<tr><td><b>" + Config.GetFastIdleTitle() + " Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";


                sResult += GenHtmlFieldCode(GasFields.RPM, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.HC, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.CO2, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.O2, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                {
                    sResult += GenHtmlFieldCode(GasFields.NOX, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                }
                sResult += GenHtmlFieldCode(GasFields.LAMBDA, this.Meas.FastIdle1Data, this.Limits.FastIdle);
                sResult += GenHtmlFieldCode(GasFields.AFR, this.Meas.FastIdle1Data, this.Limits.FastIdle);

                // Any non-zero IsValid shows the second run here, whereas the combo and slip
                // layouts require exactly 1.
                if (this.Meas.FastIdle2Data.IsValid != 0)
                {
                    sResult = sResult + "<tr><td><b>" + Config.GetFastIdleTitle() + " 2 Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
                    sResult += GenHtmlFieldCode(GasFields.RPM, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                    sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                    sResult += GenHtmlFieldCode(GasFields.HC, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                    sResult += GenHtmlFieldCode(GasFields.CO2, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                    sResult += GenHtmlFieldCode(GasFields.O2, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                    if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                    {
                        sResult += GenHtmlFieldCode(GasFields.NOX, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                    }
                    sResult += GenHtmlFieldCode(GasFields.LAMBDA, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                    sResult += GenHtmlFieldCode(GasFields.AFR, this.Meas.FastIdle2Data, this.Limits.FastIdle);
                }
            }
            if (Procedure != GTProcedure.Visual)
            {
                sResult = sResult + "<tr><td><b>Idle Test</b></td> <td></td> <td></td> <td></td> <td></td></tr>\r\n";
                sResult += GenHtmlFieldCode(GasFields.RPM, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.CO, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.HC, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.CO2, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.O2, this.Meas.IdleData, this.Limits.Idle);
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
                {
                    sResult += GenHtmlFieldCode(GasFields.NOX, this.Meas.IdleData, this.Limits.Idle);
                }
                sResult += GenHtmlFieldCode(GasFields.LAMBDA, this.Meas.IdleData, this.Limits.Idle);
                sResult += GenHtmlFieldCode(GasFields.AFR, this.Meas.IdleData, this.Limits.Idle);
            }

            sResult = sResult + "<tr></tr>";
            sResult = sResult + "<tr><td><b>Overall Result</b></td> <td></td> <td></td> <td></td> <td align=center><b>" + GasTypes.GetResultOverall(this, false) + "</b></td></tr>\r\n";
            return strBegin + sResult + strEnd;
        } // GenerateHtmlEUCatalyst
        // ---------------------------
        public string GenHtmlFieldCode(GasFields field, GTGasData data, GTGasDataLimit limit)
        {
            // Builds one five-cell HTML row from GenFieldValues, then adjusts the title for smoke
            // rows and the value for manual RPM.
            string sTitle = "";
            string sLimit = "";
            string sValue = "";
            string sResult = "";

            GasTestType.GenFieldValues(field, data, limit, ref sTitle, ref sLimit, ref sValue, ref sResult);

            // A single space, used as the empty placeholder, becomes &nbsp; so the HTML cell keeps
            // its height.
            if (sTitle == " ") { sTitle = "&nbsp;"; }
            if (sLimit == " ") { sLimit = "&nbsp;"; }
            if (sValue == " ") { sValue = "&nbsp;"; }
            if (sResult == " ") { sResult = "&nbsp;"; }

            // Per-reading smoke rows take the DPM MAX title and mean rows take DPM AVG, replacing
            // the field titles.
            if (field == GasFields.SMOKEABSORPTION || field == GasFields.SMOKEOPACITY)
            {
                sTitle = GetTitle(GasFields.DPM_MAX);
            }
            else if (field == GasFields.OPACITY_MEAN || field == GasFields.ABSORPT_MEAN)
            {
                sTitle = GetTitle(GasFields.DPM_AVG);
            }
            else if(field == GasFields.RPM)
            {
                // A manual RPM source always shows "Manual Check" with Pass, whatever the measured
                // RPM or its limits.
                if(this.RpmSource == GTRpmType.Manual || this.RpmSource == GTRpmType.ManualPrompt)
                {
                    sValue = "Manual Check";
                    sResult = "Pass";
                }
            }

            // The first cell is always an empty placeholder.
            return "<tr><td>&nbsp;</td><td>" + sTitle + "</td><td align=center>" + sLimit + "</td><td align=center>" + sValue + "</td><td align=center>" + sResult + "</td></tr>\r\n";
        }

        public ThermalReport GenerateThermalReport(ThermalReportType type, GasSettings settings)
        {
            // The slip is built in three parts, in order: the header, a body chosen by build and
            // method, then the footer.
            ThermalReport report = new ThermalReport(type);
            ThermalPrintHeader(report);
            // AU builds print gas or smoke depending on the method. Other builds fall back to the
            // AU gas layout for methods that are neither EU gas nor smoke.
            if(Config.IsBuildAU())// AU gas &smoke
            {
                if (Method == GTMethod.SmokeTest)
                {
                    ThermalPrintReportAuSmoke(report, settings);
                }
                else
                {
                    ThermalPrintReportAus(report, settings);
                }
            }
            else // UK (EU) gas  & smoke
            {
                switch (Method)
                {
                    case GTMethod.EuropeanVosa:
                    this.ThermalPrintReportEuGas(report);
                    break;
                case GTMethod.SmokeTest:
                    ThermalPrintReportEuSmoke(report, settings);
                    break;
                default:
                    ThermalPrintReportAus(report, settings);
                    break;
                }
            }
           

            ThermalPrintFooter(report);

            return report;
        }
        // --
        public ThermalReport ThermalPrintReportEuGas(ThermalReport report)
        {
            ThermalReport rpt = report;

            // Each procedure prints a two-line heading, and any other procedure prints none.
            switch (Procedure)
            {
                case GTProcedure.BasicEmissionTest:
                    rpt.AppendLine("MOT Exhaust Emissions Test:");
                    rpt.AppendLine("  Basic Emission Test");
                    break;
                case GTProcedure.Catalyst:
                    rpt.AppendLine("MOT Exhaust Emissions Test:"); 
                    rpt.AppendLine("  Catalyst equipped vehicle"); break;
                case GTProcedure.NonCatalyst:
                    rpt.AppendLine("MOT Exhaust Emissions Test:"); 
                    rpt.AppendLine("  Non-catalyst equipped vehicle"); break;
                case GTProcedure.Visual:
                    rpt.AppendLine("MOT Exhaust Emissions Test:");
                    rpt.AppendLine("  Visual Check"); break;
            }

            rpt.AppendLine();
            rpt.AppendLine("Vehicle Details");
            rpt.Append("Test No:  ");
            // Each label is printed on the left and its value right-aligned, and AppendNextLine
            // then ends the line.
            rpt.AppendRight(this.TestNumber.ToString()); rpt.AppendNextLine();
            
            rpt.Append("Rego:"); rpt.AppendRight(this.Vehicle.rego);rpt.AppendNextLine();
            // Make, model, series and engine size are printed only for catalyst tests.
            if (Procedure == GTProcedure.Catalyst)
            {
            rpt.Append("Manufacturer:"); rpt.AppendRight(this.Vehicle.make);rpt.AppendNextLine();
            rpt.Append("Model:"); rpt.AppendRight(this.Vehicle.model);rpt.AppendNextLine();
            rpt.Append("Series:"); rpt.AppendRight(this.Vehicle.series);rpt.AppendNextLine();
            rpt.Append("Engine Capacity: "); rpt.AppendRight(this.Vehicle.engineSizeCc.ToString() + " CC");rpt.AppendNextLine();
            }
            // Fuel is printed only for non-catalyst and visual tests.
            if (Procedure == GTProcedure.NonCatalyst || Procedure == GTProcedure.Visual)
            {
                rpt.Append("Fuel:   "); rpt.AppendRight(GasTypes.ToString(this.Vehicle.fuel)); rpt.AppendNextLine();
            }
            // BasicEmissionTest slips omit the odometer reading.
            if (Procedure == GTProcedure.NonCatalyst || Procedure == GTProcedure.Visual || Procedure == GTProcedure.Catalyst)
            {
                rpt.Append("Odometer Reading:");
                rpt.AppendRight(GasTestType.PrintOdometer(this.TestParam.odometerUnit, this.Vehicle.odometerKm)); rpt.AppendNextLine();
            }

            rpt.AppendLine();
            rpt.AppendLine("Results");
            rpt.AppendHLine();

            // The oil line appears only for BET and catalyst tests and reads IdleData, not the
            // fast idle reading.
            if (Procedure == GTProcedure.BasicEmissionTest || Procedure == GTProcedure.Catalyst)
            {
                rpt.Append("Oil Temp:   ");
                // Oil is printed as a manual method whenever the reading is out of range, below 0
                // or above 130, or was not taken by sensor.
                if (this.Meas.IdleData.Oil > 130 || this.Meas.IdleData.Oil < 0 || TempCheckMethod != GTTempCheckType.SENSOR)
                {
                    switch (TempCheckMethod)
                    {
                        case GTTempCheckType.GAUGE: rpt.AppendRight("Manual"); rpt.AppendNextLine(); rpt.AppendCenterLine("(using temperature gauge)"); break;
                        case GTTempCheckType.FANON: rpt.AppendRight("Manual"); rpt.AppendNextLine(); rpt.AppendCenterLine("(using cooling fan)"); break;
                        case GTTempCheckType.PIPEHOT: rpt.AppendRight("Manual"); rpt.AppendNextLine(); rpt.AppendCenterLine("(using coolant pipes)"); break;
                        // A method not listed prints -N/A- on the left side rather than
                        // right-aligned.
                        default: rpt.Append("-N/A-"); break;
                    }
                }
                else
                {
                    // A sensor reading from 0 to 130 prints in whole degrees.
                    rpt.AppendRight(this.Meas.IdleData.Oil.ToString("0") + " degC");
                    
                }
                rpt.AppendNextLine();
                
            }
            
            rpt.AppendLine();
            // The procedure-specific block follows the common details.
            switch (Procedure)
            {
                case GTProcedure.BasicEmissionTest: ThermalPrintReportEuGas_Bet(report); break;
                case GTProcedure.Catalyst: ThermalPrintReportEuGas_Catalyst(report); break;
                case GTProcedure.NonCatalyst: ThermalPrintReportEuGas_NonCatalyst(report); break;
                case GTProcedure.Visual: ThermalPrintReportEuGas_Visual(report); break;
            }

            rpt.AppendLine();
            rpt.AppendLine("Test Results");
            rpt.AppendHLine();
	        // The FastIdle and Idle lines appear only for the procedures that measure them. The
	        // overall line always appears.
	        if  (Procedure == GTProcedure.BasicEmissionTest || Procedure== GTProcedure.Catalyst)
            {
                rpt.Append("FastIdle: ");rpt.AppendRight(GasTypes.ToString(this.Results.FastIdle.Overall));rpt.AppendNextLine();
            }
	        // The second fast idle line needs both the Catalyst procedure and IsValid equal to 1.
	        if  (Procedure== GTProcedure.Catalyst && this.Meas.FastIdle2Data.IsValid == 1)
            {
                rpt.Append("FastIdle2:   ");rpt.AppendRight(GasTypes.ToString(this.Results.FastIdle2.Overall));rpt.AppendNextLine();
            }
	        if  (Procedure== GTProcedure.BasicEmissionTest || Procedure== GTProcedure.NonCatalyst || Procedure== GTProcedure.Catalyst)
            {
                rpt.Append("Idle Test:   ");rpt.AppendRight(GasTypes.ToString(this.Results.Idle.Overall));rpt.AppendNextLine();
            }
            rpt.Append("Overall:");rpt.AppendRight(GasTypes.ToString(Results.Overall));rpt.AppendNextLine();

            return rpt;
        }
        // ------------
        private ThermalReport ThermalPrintHeader(ThermalReport report)
        {
            ThermalReport rpt =report;
            rpt.AppendLine("");
            rpt.AppendHLine('=');
            rpt.AppendCenterLine("MelveZo");
            // Smoke tests print the smoke meter heading and model and the smoke serial. Every
            // other method prints the gas analyser heading and the meter serial.
            if (Method == GTMethod.SmokeTest)
            {
                rpt.AppendCenterLine("Diesel Smoke Meter");
                rpt.AppendCenterLine(this.Meter.meterVersion);
            }
            else
            {
                rpt.AppendCenterLine("4/5 Gas Analyser");
                rpt.AppendCenterLine(this.Meter.meterVersion);
            }
            rpt.AppendHLine();
            rpt.Append("Model:     ");

            if (Method == GTMethod.SmokeTest)
            {      
                rpt.AppendLine("Auto Smoke");
            }
            else
            {
                rpt.Append("Auto Gas");
                // Any model other than FOURGAS is labelled Five Gas.
                if (this.Meter.meterModel == DEV_MODELTYPE.FOURGAS)
                {
                    rpt.Append("(Four Gas)");
                }
                else
                {
                    rpt.Append("(Five Gas)");
                }
            }

            rpt.AppendLine();
            if (Method == GTMethod.SmokeTest)
            {
                rpt.AppendLine("Serial:    " + Meter.smokeSerial.ToString());
            }
            else
            {
                rpt.AppendLine("Serial:    " + Meter.meterSerial.ToString());
            }
	        // Date and time use the current culture's short date and long time formats.
	        rpt.AppendLine("Date:      " + TestDateTime.ToShortDateString());
	        rpt.AppendLine("Time:      " + TestDateTime.ToLongTimeString());
            rpt.AppendLine();
	        // Other report types print no copy banner.
	        switch(rpt.Type)
	        {

	            case ThermalReportType.GASTEST_PRINTCOPY_CUSTOMER:	rpt.AppendCenterLine(" *** CUSTOMER COPY ***");break;
	            case ThermalReportType.GASTEST_PRINTCOPY_STATION:	rpt.AppendCenterLine(" *** MOT STATION COPY ***");break;
	            case ThermalReportType.GASTEST_PRINTCOPY_DUPLICATE:	rpt.AppendCenterLine(" *** DUPLICATE COPY ***");break;
	        }
            rpt.AppendLine();

            return rpt;
        }
        // -----------------
        private ThermalReport ThermalPrintFooter(ThermalReport report)
        {
            ThermalReport rpt = report;
            rpt.AppendHLine();
            // The print date is the moment of printing, not the test date.
            rpt.Append("Print Date:");rpt.AppendRight(DateTime.Now.ToShortDateString());rpt.AppendNextLine();
            rpt.Append("Calib Date:");rpt.AppendRight(this.CalibrationDate.ToShortDateString());rpt.AppendNextLine();
            rpt.AppendLine();
            rpt.AppendCenterLine("Vehicle Testing Station");
            rpt.AppendNextLine();
	        // The testing station's name, address and number come from VtsInfo, followed by the
	        // examiner's name.
	        rpt.Append("Name: ");rpt.AppendRight(this.VtsInfo.Name);rpt.AppendNextLine();
            rpt.Append("Address: ");rpt.AppendRight(this.VtsInfo.Address);rpt.AppendNextLine();
            rpt.Append("Number: ");rpt.AppendRight(this.VtsInfo.Number);rpt.AppendNextLine();
            rpt.Append("Tested By: ");rpt.AppendRight(this.Examiner.Name);rpt.AppendNextLine();
            rpt.AppendLine();rpt.AppendLine();
            rpt.AppendLine("Signature:");rpt.AppendLine();
            rpt.AppendLine();
            rpt.AppendHLine('.');rpt.AppendLine();
            rpt.AppendLine();rpt.AppendLine();
            return rpt;
        }
        // ------------
        public ThermalReport ThermalPrintReportEuSmoke(ThermalReport report,GasSettings settings)
        {
            ThermalReport rpt=report;
            float odo;
            // This starting value sits below any real reading, so the first sample always replaces
            // it.
            float maxOil= -12345;
            // The highest oil reading is searched over the first Count entries only.
            float[] oilArr = Meas.SmokeOilTemp.SmokeItems;
            Opacity zeroVal=new Opacity(Meas.SmokeZeroVal.MeanSmoke);

            for (int i = 0; i < Meas.SmokeOilTemp.Count; i++)
            {
                if (oilArr[i] > maxOil)
                {
                    maxOil = oilArr[i];
                }
            }

            rpt.AppendLine("Test Info");
            // The test number line is skipped when MotTestNumber is null or empty.
            if (MotTestNumber != null && MotTestNumber.Length > 0)
            {
                rpt.Append("MOT Test No: "); rpt.AppendRight(this.MotTestNumber); rpt.AppendNextLine();
            }
            rpt.Append("Vehicle Reg. (VRM):"); rpt.AppendRight(Vehicle.rego); rpt.AppendNextLine();
            rpt.Append("Tester Id:"); rpt.AppendRight(Examiner.Name); rpt.AppendNextLine();
            rpt.Append("Vehicle ID (VIN):"); rpt.AppendRight(Vehicle.vin); rpt.AppendNextLine();
            rpt.Append("Make:"); rpt.AppendRight(Vehicle.make); rpt.AppendNextLine();
            rpt.Append("Model:"); rpt.AppendRight(Vehicle.model); rpt.AppendNextLine();
            rpt.Append("Fuel:"); rpt.AppendRight(GasTypes.ToString(Vehicle.fuel)); rpt.AppendNextLine();
            rpt.Append("Engine Size:"); rpt.AppendRight(Vehicle.engineSizeCc.ToString() + " CC"); rpt.AppendNextLine();
            // Visual smoke tests skip the cylinder and oil details.
            if (this.Procedure != GTProcedure.SmokeVisual)
            {
                // The cast to byte keeps only the low byte of cylinders and strokes.
                int cylinder = (byte)Vehicle.cylinders;
                int strokes = (byte)Vehicle.strokes;
                rpt.Append("Cylinders: "); rpt.AppendRight(cylinder.ToString() + " (" + strokes.ToString() + "S)"); rpt.AppendNextLine();
            }

            if (this.Procedure != GTProcedure.SmokeVisual)
            {
                // The "no temperature" line only appears when oil samples exist but no sensor was
                // used. Otherwise the maximum is printed, and it shows as N/A when there were no
                // samples.
                if (this.TempCheckMethod != GTTempCheckType.SENSOR && this.Meas.SmokeOilTemp.Count > 0)
                {
                    rpt.AppendLine("No engine temperature taken");
                }
                else
                {
                    rpt.Append("Engine Oil temp: ");
                    rpt.AppendRight(PrintGas(GasFields.OIL,maxOil,false) + " degC");
                    rpt.AppendNextLine();
                    // For example, a maximum of 75 prints the below-80 note, and a maximum of 80
                    // does not.
                    if (maxOil < 80)
                    {
                        rpt.AppendCenterLine("Tested at below 80degC");
                        rpt.AppendCenterLine(" oil temperature");
                        rpt.AppendNextLine();
                    }
                }


            }

            rpt.Append("f ");
            rpt.AppendRight(GasTypes.GetProcedureType(this));
            rpt.AppendNextLine();
            if (this.Procedure != GTProcedure.SmokeVisual)
            {
                // Ten or more absorption readings mark the report as a correlation test.
                if (this.Meas.SmokeAbsorption.Count >= 10)
                {
                    rpt.AppendLine();
                    rpt.AppendLine("*** FAS CORRELATION TEST ***");
                    rpt.AppendLine();
                }

                // The limit line shows the stored absorption limit and the stored opacity limit
                // side by side.
                rpt.Append("Test limit:" + "  " );
                rpt.Append(PrintGas(GasFields.ABSORPT_MEAN, Limits.FastIdle.Absorption.MaxLimit,true));
                rpt.AppendRight(GasTestType.PrintGas(GasFields.OPACITY_MEAN, Limits.FastIdle.SmokeOpacity.MaxLimit,true));
                rpt.AppendNextLine();

                // The fast pass limit line appears only for the fast pass procedure, in the unit
                // chosen by settings.
                if (Procedure == GTProcedure.SmokeFastPass)
                {
                    rpt.Append("Fast Pass Limit: ");
                    if (settings.unitSmoke == SmokeUnit.Opacity)
                    {
                        rpt.AppendRight(GasTestType.PrintGas(GasFields.OPACITY_MEAN, Limits.Idle.SmokeFastpass.MaxLimit, true));
                    }
                    else
                    {
                        rpt.AppendRight(GasTestType.PrintGas(GasFields.ABSORPT_MEAN, (float)Units.GetAbsorption(Limits.Idle.SmokeFastpass.MaxLimit, Units.EOPL_215_UNFILTERED), true));

                    }
                    rpt.AppendNextLine();

                }

            }

            // Duration is in seconds and is printed in whole minutes. Values of 50000 or more are
            // omitted.
            if (this.Duration < 50000)
            {
                rpt.Append("Duration:" + "  " );
                // For example, 600 seconds prints as "10 minute".
                odo = (float)(this.Duration / 60.0f);
                rpt.AppendRight(odo.ToString("0") + " minute"); rpt.AppendNextLine();
            }
            
            rpt.AppendHLine();
            // Visual smoke tests print the two check answers and their verdicts. Other smoke tests
            // print the readings block.
            if (this.Procedure == GTProcedure.SmokeVisual)
            {
                rpt.Append("Check 1: ");rpt.Append(GasTypes.ToString(SmokeCheck1));rpt.AppendRight(GasTypes.ToString(Results.SmokeLevel));rpt.AppendNextLine();
                rpt.Append("Check 2: ");rpt.Append(GasTypes.ToString(SmokeCheck2));rpt.AppendRight(GasTypes.ToString(Results.SmokeLevel2));rpt.AppendNextLine();
            }
            else
            {
                rpt = this.appendSmokeTestResultLines(rpt, settings);
                rpt.AppendNextLine();
            }
            
            // This prints Results.Overall after the readings block, which may already have forced
            // it to FAIL.
            rpt.Append("Test Result: ");
            rpt.AppendRight(GasTypes.ToString(this.Results.Overall));
            rpt.AppendNextLine();
            
            return rpt;
        }
        /// <summary>
        /// Prints the readings, the mean, the zero drift and, when enabled, the ATQ lines. Its ATQ
        /// step writes ATQNumber, ATQResult and both phase ATQ verdicts, and its last step can
        /// change Results.Overall.
        /// </summary>
        private ThermalReport appendSmokeTestResultLines(ThermalReport r,GasSettings settings)
        {
            string opacity, absorption;
            bool isOpacityOrAbsorpt = false;
            float meanVal = 0;

            r.AppendLine();
            r.AppendCenterLine("-- Smoke Readings --");
            r.Append("#      Absorption");
            r.AppendRight("Opacity");

            // Readings are skipped when there are none or the test was aborted.
            if (Meas.SmokeAbsorption.Count == 0 || Results.Overall == GTResult.ABORT)
            {
                r.AppendLine("No readings taken");
                return r;
            }

            // Each reading is printed in both units. The chosen unit is shown exactly and the
            // other is converted from it.
            isOpacityOrAbsorpt = (TestParam.smokeUnit == SmokeUnit.Opacity);
            // TestParam.smokeUnit, not the settings object, decides which unit is the measured one
            // in this block.
            for (int i = 0; i < Meas.SmokeAbsorption.Count; i++)
            {
                int index = i + 1;
                meanVal = (isOpacityOrAbsorpt) ?
                    Meas.SmokeOpacity.SmokeItems[i] : Meas.SmokeAbsorption.SmokeItems[i];
                r.Append(index.ToString() + "        ");
                if (isOpacityOrAbsorpt)
                {
                    // In opacity mode each opacity is converted to absorption for the left column.
                    // In absorption mode the conversion runs the other way.
                    absorption = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, Opacity.ToAbsorption(meanVal, Units.EOPL_215_UNFILTERED), true);
                    opacity = GasTestType.PrintGas(GasFields.OPACITY_MEAN, meanVal, true);
                }
                else
                {
                    absorption = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, meanVal, true);
                    opacity = GasTestType.PrintGas(GasFields.OPACITY_MEAN, Absorption.ToOpacity(meanVal, Units.EOPL_215_UNFILTERED), true);
                }
                // The superscript minus-one is replaced with plain "m-1" for the thermal slip.
                if(absorption.Contains(" m" + '\u207B' + '\u00B9'))
                {
                    r.Append(absorption.Replace(" m" + '\u207B' + '\u00B9', " m-1"));
                }
                else
                {
                    r.Append(absorption);
                }
                r.AppendRight(opacity);
                r.AppendNextLine();
            }
            r.Append("Mean: ");
            // VOID and ABORT print N/A instead of a mean.
            if (Results.Overall == GTResult.VOID || Results.Overall == GTResult.ABORT)
            {
                r.Append(" N/A ");
            }
            else
            {
                meanVal = (isOpacityOrAbsorpt) ? Meas.SmokeOpacity.MeanSmoke : Meas.SmokeAbsorption.MeanSmoke;
                
                if (isOpacityOrAbsorpt)
                {
                    absorption = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, Opacity.ToAbsorption(meanVal, Units.EOPL_215_UNFILTERED), true);
                    opacity = GasTestType.PrintGas(GasFields.OPACITY_MEAN, meanVal, true);
                }
                else
                {
                    absorption = GasTestType.PrintGas(GasFields.ABSORPT_MEAN, meanVal, true);
                    opacity = GasTestType.PrintGas(GasFields.OPACITY_MEAN, Absorption.ToOpacity(meanVal, Units.EOPL_215_UNFILTERED), true);
                }
                if (absorption.Contains(" m" + '\u207B' + '\u00B9'))
                {
                    absorption=absorption.Replace(" m" + '\u207B' + '\u00B9', " m-1");                    
                }
                r.Append("   ");
                r.Append(absorption);
                r.AppendRight(opacity);
            }
            r.AppendNextLine();
            r.Append("Zero drift: "); 
            // Zero drift is N/A when no drift values exist or the test aborted. Otherwise it is
            // printed as absorption with a plain m-1 unit.
            if (Meas.SmokeZeroVal.Count == 0 || Results.Overall == GTResult.ABORT)
            {
                r.Append("N/A");
            }
            else
            {
                r.Append(PrintGas(GasFields.ABSORPT_MEAN,
                    (float)Units.GetAbsorption(Meas.SmokeZeroVal.MeanSmoke, Units.EOPL_215_UNFILTERED),false)+ " m-1");
            }
            r.AppendNextLine();

            // Without reportShowATQ this block is skipped, so ATQResult keeps whatever value an
            // earlier step left, and the override below still reads it.
            if (settings.reportShowATQ)
            {
                // compute atq
                float atqLimit = Limits.Idle.ATQ.MaxLimit;
                double atq;

                // For example, a mean opacity of 10 prints as "21.9 mg/m3".
                atq = (2.1489361702127659574468085106383 * Meas.SmokeOpacity.MeanSmoke)
                + 0.4595744680851063829787234042553;
                ATQNumber = atq.ToString("0.0");
                // An undefined limit gives an UNKNOWN verdict, and the printout shows "No limits
                // defined".
                if (atqLimit == GTLimit.UNDEFINED)
                {
                    this.ATQResult = GTResult.UNKNOWN;
                    this.Results.Idle.ATQ = GTResult.UNKNOWN;
                    this.Results.FastIdle.ATQ = GTResult.UNKNOWN;
                }
                else if (atq < atqLimit) // pass
                {
                    this.ATQResult = GTResult.PASS;
                    this.Results.Idle.ATQ = GTResult.PASS;
                    this.Results.FastIdle.ATQ = GTResult.PASS;
                }
                else
                {
                    this.ATQResult = GTResult.FAIL;
                    this.Results.Idle.ATQ = GTResult.FAIL;
                    this.Results.FastIdle.ATQ = GTResult.FAIL;
                }
                r.Append("ATQ Number: ");
                r.Append(ATQNumber + " mg/m3");
                r.AppendNextLine();
                r.Append("ATQ Result: ");
                if(atqLimit == GTLimit.UNDEFINED)
                {
                    r.AppendRight("No limits defined");
                }
                else
                {
                    // With a limit defined, the stored ATQ verdict is printed right-aligned.
                    r.AppendRight(GasTypes.ToString(ATQResult));
                }
            }

            r.Append("Test Result: ");
            // A failed ATQ forces the overall result to FAIL, unless the test is VOID or the limit
            // is not positive.
            if (Results.Overall != GTResult.VOID && ATQResult == GTResult.FAIL && Limits.Idle.ATQ.MaxLimit > 0)
            {
                Results.Overall = GTResult.FAIL;
            }
            // The printed result includes the ATQ override just applied.
            r.AppendRight(GasTypes.ToString(Results.Overall));
            r.AppendNextLine();
            return r;
        }
        // -------------
        public ThermalReport ThermalPrintReportAus(ThermalReport report,GasSettings settings)
        {
            ThermalReport rpt = report;

            // The AU gas slip prints test info, a fast idle block from FastIdle1Data, an idle
            // block from InitData, then the phase and overall results. Lambda failures change the
            // stored results while the results are printed.
            rpt.AppendLine("Test Info");
            rpt.AppendHLine();
            rpt.Append("Test No:"); rpt.AppendRight(TestNumber.ToString()); rpt.AppendNextLine();
            rpt.Append("Examiner:"); rpt.AppendRight(Examiner.Name);  rpt.AppendNextLine();
            // Vehicle.customer.Name is printed as the customer.
            rpt.Append("Customer:"); rpt.AppendRight(Vehicle.customer.Name); rpt.AppendNextLine();
            rpt.Append("Rego:"); rpt.AppendRight(Vehicle.rego); rpt.AppendNextLine();
            rpt.Append("Fuel:"); rpt.AppendRight(GasTypes.ToString(Vehicle.fuel)); rpt.AppendNextLine();
            rpt.Append("Cylinders:");
            int cylinder = (byte)Vehicle.cylinders;
            int strokes = (byte)Vehicle.strokes;
            rpt.AppendRight(cylinder.ToString() + " (" + strokes.ToString() + "S)");
            rpt.AppendNextLine();
            rpt.Append("RPM Source:"); rpt.AppendRight(GasTypes.ToString(RpmSource)); rpt.AppendNextLine();

            if (Duration < 50000)
            {
                rpt.Append("Duration:");
                // Seconds are converted to minutes with one decimal place. For example, 150 s
                // prints as 2.5 min.
                float duration = ((float)Duration / 60.0f);

                rpt.AppendRight(duration.ToString("0.0") + " min"); rpt.AppendNextLine();
            }
            rpt.AppendLine();
            rpt.AppendLine("Results"); rpt.AppendHLine();
            // The setting only changes the block title. The same FastIdle1Data is printed either
            // way.
            if (settings.chkOptStallOrFastIdle)
                rpt.AppendCenterLine("-- Fast Idle Test --");
            else rpt.AppendCenterLine("-- Stall Test --");
            // Only a run whose IsValid is exactly 1 prints readings. Otherwise the block shows
            // N/A.
            if (this.Meas.FastIdle1Data.IsValid == 1)
            {
                // Oil, CO, HC and lambda are printed with their limits, and the other gases
                // without one.
                ThermalPrintGas(rpt, "Oil Temp:", GasFields.OIL, Meas.FastIdle1Data.Oil, Limits.FastIdle.Oil);
                ThermalPrintGas(rpt, "RPM:     ", GasFields.RPM, Meas.FastIdle1Data.Rpm, null);
                ThermalPrintGas(rpt, "CO:      ", GasFields.CO, Meas.FastIdle1Data.Co, Limits.FastIdle.Co);
	            ThermalPrintGas(rpt,"HC:      ", GasFields.HC, Meas.FastIdle1Data.Hc, Limits.FastIdle.Hc);
		        
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
	            {
                    ThermalPrintGas(rpt, "NOx:     ", GasFields.NOX, Meas.FastIdle1Data.Nox, null);
	            }
                ThermalPrintGas(rpt, "CO2:     ", GasFields.CO2, Meas.FastIdle1Data.Co2,null);
                ThermalPrintGas(rpt, "O2:      ", GasFields.O2, Meas.FastIdle1Data.O2, null);
                // Lambda is printed only when the report shows lambda.
                if (settings.reportShowLambda)
	                ThermalPrintGas(rpt,"Lambda:  ", GasFields.LAMBDA, Meas.FastIdle1Data.Lambda, Limits.FastIdle.Lambda);
                ThermalPrintGas(rpt, "AFR:     ", GasFields.AFR, Meas.FastIdle1Data.Afr,null);
                ThermalPrintGas(rpt, "PEF:     ", GasFields.PEF, Meas.FastIdle1Data.Pef, null);
	        }
	        else
	        {
		        rpt.AppendLine();
		        rpt.AppendCenterLine("N/A");
		        rpt.AppendLine();    
	        }

            rpt.AppendLine();
            rpt.AppendCenterLine("-- Idle Test --");
	        // The idle block prints InitData, the data AU Calculate judges idle from for non-smoke
	        // methods.
	        if(this.Meas.InitData.IsValid == 1)
	        {
	            ThermalPrintGas(rpt,"Oil Temp:", GasFields.OIL, Meas.InitData.Oil, Limits.Idle.Oil);
	            ThermalPrintGas(rpt,"RPM:     ", GasFields.RPM, Meas.InitData.Rpm, null);
	            ThermalPrintGas(rpt,"CO:      ", GasFields.CO,  Meas.InitData.Co, Limits.Idle.Co);
	            ThermalPrintGas(rpt,"HC:      ", GasFields.HC,  Meas.InitData.Hc, Limits.Idle.Hc);
                if (this.Meter.meterModel == DEV_MODELTYPE.FIVEGAS)
	            {
	                ThermalPrintGas(rpt,"NOx:     ", GasFields.NOX, Meas.InitData.Nox, null);
	            }
                ThermalPrintGas(rpt,"CO2:     ", GasFields.CO2, Meas.InitData.Co2, null);
                ThermalPrintGas(rpt,"O2:      ", GasFields.O2, Meas.InitData.O2, null);
                if (settings.reportShowLambda)

                    ThermalPrintGas(rpt, "Lambda:  ", GasFields.LAMBDA, Meas.InitData.Lambda, Limits.Idle.Lambda);
                ThermalPrintGas(rpt,"AFR:     ", GasFields.AFR, Meas.InitData.Afr,null);
                ThermalPrintGas(rpt,"PEF:     ", GasFields.PEF, Meas.InitData.Pef,null);
            }
	        else
	        {	
                rpt.AppendLine();
                rpt.AppendCenterLine("N/A");
                rpt.AppendLine();
	        }

	        rpt.AppendLine();rpt.AppendCenterLine("-- Test Result --");
	        rpt.Append("Idle Test:");
            // With lambda shown, a lambda fail changes the stored phase and overall results to
            // FAIL as the slip is printed.
            if (settings.reportShowLambda && this.Results.Idle.Lambda == GTResult.FAIL)
            {
                this.Results.Idle.Overall = GTResult.FAIL;
            }
	        // The idle verdict is printed after any lambda override above.
	        rpt.AppendRight(GasTypes.ToString(Results.Idle.Overall));rpt.AppendNextLine();
            if (settings.chkOptStallOrFastIdle)
            {
                rpt.Append("FastIdle:");
            }
            else
            {
                rpt.Append("Stall Test:");
            }
            // The same lambda override applies to the fast idle verdict.
            if (settings.reportShowLambda && this.Results.FastIdle.Lambda == GTResult.FAIL)
            {
                this.Results.FastIdle.Overall = GTResult.FAIL;
            }
	        rpt.AppendRight(GasTypes.ToString(Results.FastIdle.Overall));rpt.AppendNextLine();
	        rpt.Append("Overall:");

            if (settings.reportShowLambda &&  
                (Results.Idle.Lambda == GTResult.FAIL || Results.FastIdle.Lambda == GTResult.FAIL||Results.FastIdle2.Lambda == GTResult.FAIL))
            {
                Results.Overall = GTResult.FAIL;
            }
            // Overall is forced to FAIL when any of the three lambda verdicts failed, including
            // FastIdle2, which this slip does not print.
            rpt.AppendRight(GasTypes.ToString(Results.Overall));rpt.AppendNextLine();

            return rpt;
        }
        // --------------------
        public ThermalReport ThermalPrintReportAuSmoke(ThermalReport report, GasSettings settings)
        {
            // Prints test info, the oil temperature, the limits and the readings block. The test
            // result line comes from appendSmokeTestResultLines.
            ThermalReport rpt = report;
            int cylinder;
            int strokes;
            float maxOil = -12345;
            float[] oilArr = Meas.SmokeOilTemp.SmokeItems;

            for (int i = 0; i < Meas.SmokeOilTemp.Count; i++)
            {
                if (oilArr[i] > maxOil)
                {
                    maxOil = oilArr[i];
                }
            }

            rpt.AppendLine("Test Info");
            rpt.AppendHLine();
            rpt.Append("Test No:"); rpt.AppendRight(TestNumber.ToString()); rpt.AppendNextLine();
            rpt.Append("Examiner:"); rpt.AppendRight(Examiner.Name); rpt.AppendNextLine();
            rpt.Append("Customer:"); rpt.AppendRight(Vehicle.customer.Name); rpt.AppendNextLine();
            rpt.Append("Rego:"); rpt.AppendRight(Vehicle.rego); rpt.AppendNextLine();
            rpt.Append("Fuel:"); rpt.AppendRight(GasTypes.ToString(Vehicle.fuel)); rpt.AppendNextLine();
            rpt.Append("Cylinders:");
            cylinder = (byte)Vehicle.cylinders;
            strokes = (byte)Vehicle.strokes;
            rpt.AppendRight(cylinder.ToString() + " (" + strokes.ToString() + "S)");
            rpt.AppendNextLine();
            rpt.Append("RPM Source:"); rpt.AppendRight(GasTypes.ToString(RpmSource)); rpt.AppendNextLine();

            if (Duration < 50000)
            {
                rpt.Append("Duration:");
                float duration = ((float)Duration / 60.0f);

                rpt.AppendRight(duration.ToString("0.0") + " min"); rpt.AppendNextLine();
            }
            rpt.AppendLine();
            rpt.AppendLine("Results"); rpt.AppendHLine();

            // As in the EU smoke slip, the oil line is replaced by a note only when samples exist
            // but no sensor was used.
            if (this.TempCheckMethod != GTTempCheckType.SENSOR && this.Meas.SmokeOilTemp.Count > 0)
            {
                rpt.AppendLine("No engine temperature taken");
            }
            else
            {
                rpt.Append("Oil Temp:");
                rpt.AppendRight(PrintGas(GasFields.OIL, maxOil, false) + " degC");
                rpt.AppendNextLine();
                if (maxOil < 80)
                {
                    rpt.AppendCenterLine("Tested at below 80degC");
                    rpt.AppendCenterLine(" oil temperature");
                }
            }
            rpt.AppendNextLine();
            rpt.AppendLine();

            // Ten or more readings add the correlation banner.
            if (this.Meas.SmokeAbsorption.Count >= 10)
            {
                rpt.AppendLine();
                rpt.AppendLine("*** FAS CORRELATION TEST ***");
                rpt.AppendLine();


            }

            rpt.Append("Test limit:" + "  ");
            // The absorption limit is printed without PrintGas's superscript unit, with a plain
            // m-1 appended instead.
            rpt.Append(GasTestType.PrintGas(GasFields.ABSORPT_MEAN, Limits.FastIdle.Absorption.MaxLimit, false) + " m-1");
            // The opacity limit shown is converted from the absorption limit, the reverse of the
            // EU slip, which prints both stored limits.
            float opacityValue = (float)(Units.GetOpacity(Limits.FastIdle.Absorption.MaxLimit,Units.EOPL_215_UNFILTERED));
            rpt.AppendRight(GasTestType.PrintGas(GasFields.OPACITY_MEAN,opacityValue, true));
            rpt.AppendNextLine();

            if (Procedure == GTProcedure.SmokeFastPass)
            {
                rpt.Append("Fast Pass Limit: ");
                if (settings.unitSmoke == SmokeUnit.Opacity)
                {
                    rpt.AppendRight(GasTestType.PrintGas(GasFields.OPACITY_MEAN, Limits.Idle.SmokeFastpass.MaxLimit, true));
                }
                else
                {
                    rpt.AppendRight(GasTestType.PrintGas(GasFields.ABSORPT_MEAN, 
                        (float)Units.GetAbsorption(Limits.Idle.SmokeFastpass.MaxLimit,Units.EOPL_215_UNFILTERED), false)+" m-1");
                    
                }
                rpt.AppendNextLine();

            }

            
            // The ATQ limit line appears only when ATQ is shown, and it uses default float
            // formatting.
            if (settings.reportShowATQ)
            {
                rpt.Append("ATQ Limit: ");
                if (Limits.Idle.ATQ.MaxLimit == GTLimit.UNDEFINED)
                {
                    rpt.AppendRight("No limits defined");
                }
                else
                {
                    rpt.AppendRight(Limits.Idle.ATQ.MaxLimit.ToString() + " mg/m3");
                }
                rpt.AppendNextLine();
            }
            rpt.AppendLine();

            // The readings block may update the ATQ results and Results.Overall.
            rpt = this.appendSmokeTestResultLines(rpt, settings);
            rpt.AppendNextLine();
            return rpt;
 
 
        }
        // ---------------------
        private void ThermalPrintGas(ThermalReport report, string title, GasFields field, float value, GTLimit limit)
        {
            // Prints one gas line: the value with its unit, then the limit right-aligned when
            // there is one.
            ThermalReport rpt = report;
            // The degree sign is replaced with deg for the printer. Limits are printed without
            // units, so they never carry a degree sign.
            rpt.Append(title);rpt.Append(GasTestType.PrintGas(field, value).Replace("°","deg"));
            // The limit column appears only when the limit object is present and valid. Its form
            // depends on which bounds are defined.
            if (limit != null && limit.IsValid)
            {

                if (limit.MaxLimit != GTLimit.UNDEFINED && limit.MinLimit != GTLimit.UNDEFINED)
                {
                    // For example, RPM limits of 2500 and 3000 print as "2500-3000", a CO maximum
                    // of 0.3 alone prints "<=0.300", and an oil minimum of 60 alone prints ">=60".
                    rpt.AppendRight(GasTestType.PrintGas(field,limit.MinLimit,false) + "-" + GasTestType.PrintGas(field,limit.MaxLimit, false));
                }
                else if (limit.MaxLimit != GTLimit.UNDEFINED && limit.MinLimit == GTLimit.UNDEFINED)
                {
                    rpt.AppendRight("<=" + GasTestType.PrintGas(field, limit.MaxLimit, false));
                }
                else if (limit.MaxLimit == GTLimit.UNDEFINED && limit.MinLimit != GTLimit.UNDEFINED)
                {
                    rpt.AppendRight(">=" + GasTestType.PrintGas(field, limit.MinLimit, false));
                }
            }
            // The line is ended even when no limit was printed.
            rpt.AppendNextLine();
        }
        // ---------------
        public ThermalReport ThermalPrintReportEuGas_Bet(ThermalReport report)
        {
            ThermalReport prn = report;
            // Prints each fast idle and idle reading with its verdict, followed by a limit line.
            prn.AppendCenterLine("-- Fast Idle Test --");
            if (this.IsRpmManual())
            {
                prn.AppendLine("Engine speed measurement by manual observation ");
            }
            else
            {

                prn.Append("RPM:        ");
                prn.Append(PrintGas(GasFields.RPM, this.Meas.FastIdle1Data.Rpm, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Rpm));
                prn.AppendNextLine();
            }

            // The RPM limit is printed even when the speed was observed manually.
            prn.Append("RPM Limit:  ");
            prn.Append(PrintGas(GasFields.RPM, this.Limits.FastIdle.Rpm.MinLimit, false));
            prn.Append(" - ");
            prn.Append(PrintGas(GasFields.RPM, this.Limits.FastIdle.Rpm.MaxLimit, true));
            prn.AppendLine();

            // The RPM fail note is printed only for measured RPM, not manual observation.
            if (this.Results.FastIdle.Rpm == GTResult.FAIL && !this.IsRpmManual())
                prn.AppendLine("The engine speed is constrained in the test, and this is considered to be a pass because of the 2s out limit buffer time.");

            prn.Append("CO:         ");
            // A run not marked valid prints N/A for the reading but still prints the limit line.
            if (this.Meas.FastIdle1Data.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.CO, this.Meas.FastIdle1Data.Co, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Co));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");

            prn.Append("CO Limit: <= ");
            prn.AppendLine(GasTestType.PrintGas(GasFields.CO, this.Limits.FastIdle.Co.MaxLimit, true));

            prn.Append("HC:         ");
            if (this.Meas.FastIdle1Data.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.HC, this.Meas.FastIdle1Data.Hc, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Hc));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");

        
            prn.Append("HC Limit: <= ");
            prn.Append(PrintGas(GasFields.HC, this.Limits.FastIdle.Hc.MaxLimit, true));
            prn.AppendLine();

            prn.Append("Lambda:     ");
            if (this.Meas.FastIdle1Data.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.LAMBDA, this.Meas.FastIdle1Data.Lambda, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Lambda));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");

            // Both lambda bounds go through PrintGas, so an undefined bound reads N/A.
            prn.Append("Lambda Limit: ");
            prn.Append(PrintGas(GasFields.LAMBDA, this.Limits.FastIdle.Lambda.MinLimit, true));
            prn.Append("-");
            prn.Append(PrintGas(GasFields.LAMBDA, this.Limits.FastIdle.Lambda.MaxLimit, true));
            prn.AppendLine();

            prn.AppendLine();
            prn.AppendCenterLine("-- Idle Test --");
            if (this.IsRpmManual())
            {
                prn.AppendLine("Engine speed measurement by manual observation");
            }
            else
            {

                prn.Append("RPM:        ");
                if (this.Meas.IdleData.IsValid == 1)
                {
                    prn.Append(PrintGas(GasFields.RPM, this.Meas.IdleData.Rpm, false));
                    prn.AppendRight(GasTypes.ToString(this.Results.Idle.Rpm));
                    prn.AppendNextLine();
                }
                else prn.AppendLine("N/A");
            }
            prn.Append("RPM Limit:  ");
            prn.Append(PrintGas(GasFields.RPM, this.Limits.Idle.Rpm.MinLimit, false));
            prn.Append("-");
            prn.Append(PrintGas(GasFields.RPM, this.Limits.Idle.Rpm.MaxLimit, true));
            prn.AppendLine();

            if (this.Results.Idle.Rpm == GTResult.FAIL && !this.IsRpmManual())
                prn.AppendLine("The engine speed is constrained in the test, and this is considered to be a pass because of the 2s out limit buffer time.");

            prn.Append("CO:         ");
            if (this.Meas.IdleData.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.CO, this.Meas.IdleData.Co, true));
                prn.AppendRight(GasTypes.ToString(this.Results.Idle.Co));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");
            prn.Append("CO Limit: <= ");
            prn.Append(PrintGas(GasFields.CO, this.Limits.Idle.Co.MaxLimit, true));
            prn.AppendLine();


            return prn;
        }
        public ThermalReport ThermalPrintReportEuGas_Catalyst(ThermalReport report)
        {
            ThermalReport prn = report;

            // Prints the first fast idle run, a second run when its IsValid is 1, and the idle
            // run. Each gas line is followed by its limit.
            prn.AppendCenterLine("-- Fast Idle Test --");
            if (this.IsRpmManual())
            {
                prn.AppendLine("Engine speed measurement by manual observation.");
            }
            else
            {

                prn.Append("RPM:        ");
                if (this.Meas.FastIdle1Data.IsValid == 1)
                {
                    prn.Append(PrintGas(GasFields.RPM, this.Meas.FastIdle1Data.Rpm, true));
                    prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Rpm));
                    prn.AppendNextLine();
                }
                else prn.AppendLine("N/A");
            }

            prn.Append("RPM Limit:  " + PrintGas(GasFields.RPM, this.Limits.FastIdle.Rpm.MinLimit, false));
            prn.Append("-");
            prn.Append(PrintGas(GasFields.RPM, this.Limits.FastIdle.Rpm.MaxLimit, true));
            prn.AppendLine();
            if (this.Results.FastIdle.Rpm == GTResult.FAIL && !this.IsRpmManual())
                prn.AppendLine("The engine speed is constrained in the test, and this is considered to be a pass because of the 2s out limit buffer time.");

            prn.Append("CO:         ");
            if (this.Meas.FastIdle1Data.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.CO, this.Meas.FastIdle1Data.Co, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Co));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A\n");
            // The limit line is printed even when the reading was not valid.
            prn.AppendLine("CO Limit: <= " + PrintGas(GasFields.CO, this.Limits.FastIdle.Co.MaxLimit, true));

            prn.Append("HC:         ");
            if (this.Meas.FastIdle1Data.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.HC, this.Meas.FastIdle1Data.Hc, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Hc));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");
            prn.AppendLine("HC Limit: <= " + PrintGas(GasFields.HC, this.Limits.FastIdle.Hc.MaxLimit, true));

            prn.Append("Lambda:     ");
            if (this.Meas.FastIdle1Data.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.LAMBDA, this.Meas.FastIdle1Data.Lambda));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle.Lambda));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");
            prn.Append("Lambda Limit:");
            prn.Append(PrintGas(GasFields.LAMBDA, this.Limits.FastIdle.Lambda.MinLimit));
            prn.Append("-");
            prn.Append(PrintGas(GasFields.LAMBDA, this.Limits.FastIdle.Lambda.MaxLimit));
            prn.AppendLine();

            // Inside this block the second run's lines do not check IsValid again.
            if (this.Meas.FastIdle2Data.IsValid == 1)
            {
                prn.AppendLine();
                prn.AppendCenterLine("-- 2nd Fast Idle Test --");
                if (this.IsRpmManual())
                {
                    prn.AppendLine("Engine speed measurement by manual observation.");
                }
                else
                {

                    prn.Append("RPM:        ");
                    prn.Append(PrintGas(GasFields.RPM, this.Meas.FastIdle2Data.Rpm, true));
                    // The second fast idle lines show the verdicts of the second fast idle run.
                    prn.AppendRight(GasTypes.ToString(this.Results.FastIdle2.Rpm));
                    prn.AppendNextLine();
                }

                // The second run is compared with the same fast idle limits as the first.
                prn.Append("RPM Limit:  ");
                prn.Append(PrintGas(GasFields.RPM, this.Limits.FastIdle.Rpm.MinLimit, false));
                prn.Append("-");
                prn.Append(PrintGas(GasFields.RPM, this.Limits.FastIdle.Rpm.MaxLimit, true));
                prn.AppendNextLine();
                if (this.Results.FastIdle2.Rpm == GTResult.FAIL && !this.IsRpmManual())
                    prn.AppendLine("The engine speed is constrained in the test, and this is considered to be a pass because of the 2s out limit buffer time.");

                prn.Append("CO:         ");
                prn.Append(PrintGas(GasFields.CO, this.Meas.FastIdle2Data.Co, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle2.Co));
                prn.AppendNextLine();

                prn.Append("CO Limit: <= ");
                prn.Append(PrintGas(GasFields.CO, this.Limits.FastIdle.Co.MaxLimit, true));
                prn.AppendNextLine();

                prn.Append("HC:         ");
                prn.Append(PrintGas(GasFields.HC, this.Meas.FastIdle2Data.Hc, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle2.Hc));
                prn.AppendNextLine();

                prn.Append("HC Limit: <= ");
                prn.Append(PrintGas(GasFields.HC, this.Limits.FastIdle.Hc.MaxLimit, true));
                prn.AppendNextLine();

                prn.Append("Lambda:     ");
                prn.Append(PrintGas(GasFields.LAMBDA, this.Meas.FastIdle2Data.Lambda, true));
                prn.AppendRight(GasTypes.ToString(this.Results.FastIdle2.Lambda));
                prn.AppendNextLine();
                prn.Append("Lambda Limit:");
                prn.Append(PrintGas(GasFields.LAMBDA, this.Limits.FastIdle.Lambda.MinLimit));
                prn.Append("-");
                prn.Append(PrintGas(GasFields.LAMBDA, this.Limits.FastIdle.Lambda.MaxLimit));
                prn.AppendNextLine();


            }

            prn.AppendLine();
            prn.AppendCenterLine("-- Idle Test --");
            if (this.IsRpmManual())
            {
                prn.AppendLine("Engine speed measurement by manual observation.");
            }
            else
            {

                prn.Append("RPM:        ");
                if (this.Meas.IdleData.IsValid == 1)
                {
                    prn.Append(PrintGas(GasFields.RPM, this.Meas.IdleData.Rpm, true));
                    prn.AppendRight(GasTypes.ToString(this.Results.Idle.Rpm));
                    prn.AppendNextLine();

                }
                else prn.AppendLine("N/A");
            }
            prn.Append("RPM Limit:  ");
            prn.Append(PrintGas(GasFields.RPM, this.Limits.Idle.Rpm.MinLimit, false));
            prn.Append("-");
            prn.Append(PrintGas(GasFields.RPM, this.Limits.Idle.Rpm.MaxLimit, true));
            prn.AppendLine();
            if (this.Results.Idle.Rpm == GTResult.FAIL && !this.IsRpmManual())
                prn.AppendLine("The engine speed is constrained in the test, and this is considered to be a pass because of the 2s out limit buffer time.");

            prn.Append("CO:         ");
            if (this.Meas.IdleData.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.CO, this.Meas.IdleData.Co, true));
                prn.AppendRight(GasTypes.ToString(this.Results.Idle.Co));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");
            prn.Append("CO Limit: <= ");
            prn.Append(PrintGas(GasFields.CO, this.Limits.Idle.Co.MaxLimit, true));
            prn.AppendLine();
            

            return prn;

        }
        
        public ThermalReport ThermalPrintReportEuGas_NonCatalyst(ThermalReport report)
        {
            ThermalReport prn = report;
            // Prints idle CO and, for LPG or petrol, HC, then appends the visual idle speed and
            // smoke lines.
            prn.AppendCenterLine("-- Idle Test --");
            prn.Append("CO:          ");
            if (this.Meas.IdleData.IsValid == 1)
            {
                prn.Append(PrintGas(GasFields.CO, this.Meas.IdleData.Co, true, true));
                prn.AppendRight(GasTypes.ToString(this.Results.Idle.Co));
                prn.AppendNextLine();
            }
            else prn.AppendLine("N/A");
            prn.AppendLine("CO Limit: <= " + PrintGas(GasFields.CO, this.Limits.Idle.Co.MaxLimit, true));

            // HC is printed only for LPG and petrol. LPG also prints PEF.
            if (this.Vehicle.fuel == GTFuelType.LPG || this.Vehicle.fuel == GTFuelType.PETROL)
	        {
                prn.Append("HC:         ");

                if (this.Meas.IdleData.IsValid == 1)
		        {
                    prn.Append(PrintGas(GasFields.HC, this.Meas.IdleData.Hc, true));
                    prn.AppendRight(GasTypes.ToString(this.Results.Idle.Hc));
                    prn.AppendNextLine();
		        }
		        else prn.AppendLine("N/A");
                prn.AppendLine("HC Limit: <= " + PrintGas(GasFields.HC, this.Limits.Idle.Hc.MaxLimit, true));

		        if (this.Vehicle.fuel == GTFuelType.LPG)
		        {
                    // This note is printed text only. The method does no division itself.
                    prn.AppendLine("The HC result is divided by the PEF factor.");
                    prn.Append("PEF:        ");
                    if (this.Meas.IdleData.IsValid == 1)
                    {
                        prn.Append(PrintGas(GasFields.PEF, this.Meas.IdleData.Pef));
                    }
                    else prn.Append("N/A");
                    prn.AppendLine();
		        }

	        }
            // The visual lines are appended to the same report.
            ThermalPrintReportEuGas_Visual(prn);

            return prn;

        }
        public ThermalReport ThermalPrintReportEuGas_Visual(ThermalReport report)
        {
            ThermalReport prn = report;

            // Prints the idle speed answer and its verdict, then the first smoke check and its
            // verdict.
            prn.Append("Idle speed:  ");
	        prn.Append(GasTypes.ToString(this.IdleSpeedCheck));
            prn.AppendRight(GasTypes.ToString(this.Results.IdleSpeed));
            prn.AppendNextLine();
            prn.Append("Smoke level: ");
            prn.Append(GasTypes.ToString(this.SmokeCheck1));
            prn.AppendRight(GasTypes.ToString(this.Results.SmokeLevel));
            prn.AppendNextLine();

            return prn;
        }

        /// <summary>
        /// This is the fixed width of the MOT test number in the record file. Changing it changes
        /// the file layout.
        /// </summary>
        private static int LEN_MOT_TEST_NO = 32;
    }
}
