/*
 * Turns gas-test enum values into display text and holds the shared limits and sentinel constants.
 * It also defines small holders for smoke meter data: opacity and absorption values, status
 * bitmasks with readable descriptions, peak readings, weekly-check and calibration records, and
 * one sample of gas bench readings. SmokeDataType.Update decodes a fixed-layout device buffer
 * field by field with a little-endian BinaryReader. It clears all decoded state first and then
 * hands the tail of the buffer to SmokePeak.Read. Opacity and Absorption convert into each other
 * through Units, given an effective optical path length. The status classes keep a 32-bit mask and
 * turn the set bits into descriptions prefixed with "Opacity meter: ".
 */
using System;

namespace AutoGasLib
{
    /// <summary>
    /// Static helpers that map test enums to report text, plus shared constants. Each mapping falls
    /// back to its own default text ("Undefined", "N/A", "Unknown" or "(?)") for values it does not
    /// list, so callers never get null.
    /// </summary>
    public class GasTypes
    {
        /// <summary>
        /// Only NORMAL and NOT_NORMAL have text; a cast integer or any other value yields
        /// "Undefined".
        /// </summary>
        public  static string ToString(GTIdleSpeedCheck val)
        {
            switch (val)
            {
                case GTIdleSpeedCheck.NORMAL: return "Normal";
                case GTIdleSpeedCheck.NOT_NORMAL: return "Not Normal";
                default:
                    return "Undefined";
            }
        }

        /// <summary>
        /// NONE maps to "None", but any unlisted value yields "N/A", so the two cases can be told
        /// apart in a report.
        /// </summary>
        public static string ToString(GTSmokeType val)
        {
            switch (val)
            {
                case GTSmokeType.BLACK: return "Black";
                case GTSmokeType.BLUE: return "Blue";
                case GTSmokeType.NONE: return "None";
                default:
                    return "N/A";
            }
        }

        /// <summary>
        /// CatalystFastIdleTest gets its own label, separate from plain Catalyst.
        /// </summary>
        public static string ToString(GTCatalystType input)
        {
            switch (input)
            {
                case GTCatalystType.NoCatalyst: return "Non-Catalyst";
                case GTCatalystType.Catalyst: return "Catalyst";
                case GTCatalystType.CatalystFastIdleTest: return "Catalyst Fast Idle";
                default:
                    return "Unknown";
            }
        }

        public static string ToString(GTMethodOfLoading input)
        {
            switch (input)
            {
                case GTMethodOfLoading.None: return "None";
                case GTMethodOfLoading.TorqueStall: return "Torque Stall";
                default:
                    return "Unknown";
            }
        }

        public static string ToString(GTMethodOfSampling input)
        {
            switch (input)
            {
                case GTMethodOfSampling.None: return "None";
                case GTMethodOfSampling.Direct: return "Direct";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Covers one to ten cylinders; any other value gives "Unknown".
        /// </summary>
        public static string ToString(GTEngineType input)
        {
            switch(input)
            {
                case GTEngineType.ONE_CYLINDER: return "One Cyl.";
                case GTEngineType.TWO_CYLINDER: return "Two Cyl.";
                case GTEngineType.THREE_CYLINDER: return "Three Cyl.";
                case GTEngineType.FOUR_CYLINDER: return "Four Cyl.";
                case GTEngineType.FIVE_CYLINDER: return "Five Cyl.";
                case GTEngineType.SIX_CYLINDER: return "Six Cyl.";
                case GTEngineType.SEVEN_CYLINDER: return "Seven Cyl.";
                case GTEngineType.EIGHT_CYCLINDER: return "Eight Cyl.";
                case GTEngineType.NINE_CYCLINDER: return "Nine Cyl.";
                case GTEngineType.TEN_CYCLINDER: return "Ten Cyl.";
                default:
                    return "Unknown";
            }
        }
        /// <summary>
        /// OTHER is a listed value with its own text and is distinct from the "Unknown" fallback.
        /// </summary>
        public static string ToString(GTFuelType input)
        {
            switch(input)
            {
                case GTFuelType.PETROL: return "Petrol";
                case GTFuelType.LPG: return "LPG";
                case GTFuelType.CNG: return "CNG";
                case GTFuelType.DIESEL: return "Diesel";
                case GTFuelType.OTHER: return "Other";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Maps each result, turning ABORT into the past-tense "Aborted".
        /// </summary>
        public static string ToString(GTResult result)
        {
            switch (result)
            {
                case GTResult.PASS: return "Pass";
                case GTResult.FAIL: return "Fail";
                case GTResult.VOID: return "Void";
                case GTResult.ABORT: return "Aborted";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// TestStatus is checked first, and Results.Overall is read only when the status is
        /// COMPLETE. An ABORT status gives "Aborted" whatever the results hold, and any other
        /// status gives "Unknown". The inner switch covers only PASS, FAIL and VOID. For example,
        /// TestStatus COMPLETE with Overall set to GTResult.ABORT falls to the inner default and
        /// returns "?".
        /// </summary>
        public static string GetResultOverall(GasTestType gtest, bool useLambda)
        {
            switch (gtest.TestStatus)
            {
                case GTTestStatus.ABORT: return "Aborted";
                case GTTestStatus.COMPLETE:
                    switch(gtest.Results.Overall)
                    {
                        case GTResult.PASS: return "Pass";
                        case GTResult.FAIL: return "Fail";
                        case GTResult.VOID: return "Void";
                        default: return "?";
                    }

                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// Manual and ManualPrompt share one label, so the report cannot tell which of the two was
        /// used.
        /// </summary>
        public static string ToString(GTRpmType input)
        {
            switch (input)
            {
                case GTRpmType.Battery: return "Battery";
                case GTRpmType.InductivePickup: return "Inductive Pickup";
                case GTRpmType.Accelerometer: return "Accelerometer";
                case GTRpmType.OBD_Engine: return "OBD Engine";
                case GTRpmType.Manual:
                case GTRpmType.ManualPrompt:
                    return "Manual Check";
                default:
                    return "Unknown";
            }
        }

        /// <summary>
        /// These texts are worded as sentences for a report. Any unlisted check type gives "N/A".
        /// </summary>
        public static string ToString(GTTempCheckType input)
        {
            switch (input)
            {
                case GTTempCheckType.FANON: return "Cooling fan got ON";
                case GTTempCheckType.GAUGE: return "Temperature gauge showed hot";
                case GTTempCheckType.PIPEHOT: return "Coolant hose were hot";
                case GTTempCheckType.SENSOR: return "Oil temperature sensor used";
                default:
                    return "N/A";
            }
        }

        /// <summary>
        /// Builds a short method code and then, only for AustralianBasic, appends the procedure in
        /// brackets. For example, AustralianBasic with PCBased gives "AUS (PC)" and with Catalyst
        /// gives "AUS (?)", while EuropeanVosa gives "GAS" whatever the procedure.
        /// </summary>
        public static string GetTestMethod(GasTestType gtest)
        {
            string retVal = "";
            switch (gtest.Method)
            {
                case GTMethod.AustralianBasic: retVal = "AUS"; break;
                case GTMethod.EuropeanVosa: retVal = "GAS"; break;
                case GTMethod.SmokeTest: retVal = "SMOKE"; break;
                case GTMethod.Combo: retVal = "COMBO"; break;
                default: retVal = "Unknown"; break;
            }

            // This is the only method that gets a procedure suffix. The suffix chain tests just
            // AUBasic and PCBased; any other procedure becomes " (?)".
            if (gtest.Method == GTMethod.AustralianBasic)
            {
                if(gtest.Procedure == GTProcedure.AUBasic) 
                    retVal = retVal + " (Basic)";
                else if (gtest.Procedure == GTProcedure.PCBased)
                    retVal = retVal + " (PC)";
                else retVal = retVal + " (?)";
            }

            return retVal;
        }

        /// <summary>
        /// Maps the procedure to a label. Procedures the switch does not name leave retVal empty,
        /// and that empty text is then replaced below.
        /// </summary>
        public static string GetProcedureType(GasTestType gtest)
        {
            string retVal = "";

            switch (gtest.Procedure)
            {
                case GTProcedure.AUBasic: retVal = "Basic"; break;
                case GTProcedure.BasicEmissionTest: retVal = "Basic Emission Test"; break;
                case GTProcedure.Catalyst: retVal = "Catalyst"; break;
                case GTProcedure.NonCatalyst: retVal = "Non-Catalyst"; break;
                case GTProcedure.Visual: retVal = "Visual"; break;
                case GTProcedure.SmokeNonTurbo: retVal = "Non-Turbo"; break;
                case GTProcedure.SmokeTurbo: retVal = "Turbo"; break;
                case GTProcedure.SmokeFastPass: retVal = "Fast Pass"; break;
                case GTProcedure.SmokeRPC1: retVal = "RPC 1"; break;
                case GTProcedure.SmokeRPC2: retVal = "RPC 2"; break;
                case GTProcedure.SmokeRPC3: retVal = "RPC 3"; break;
                case GTProcedure.SmokeRPC4: retVal = "RPC 4"; break;
                case GTProcedure.SmokeVisual: retVal = "Visual Smoke"; break;
                case GTProcedure.PCBased: retVal = "PC"; break;
                default:
                    break;
            }

            // Every listed case sets non-empty text, so only the default path reaches this
            // replacement. Callers therefore always get at least "(?)".
            if (retVal.Length == 0) retVal = "(?)";

            return retVal;
        }
        /// <summary>
        /// Sentinel for a measurement that was never set. NaN below is an int with the same value,
        /// not float.NaN, so code that tests for it uses ordinary equality and the two names are
        /// interchangeable.
        /// </summary>
        public const int GASTEST_UNDEFINED_VALUE = -32000;
        public const int NaN = -32000;
        /// <summary>
        /// IsTemperatureValid uses this as an exclusive upper bound: an oil reading of exactly 130
        /// counts as invalid.
        /// </summary>
        public const float OILTEMP_VALID_MAX = 130f;
        /// <summary>
        /// IsTemperatureValid rejects oil readings at or below this marker. For rpm, IsRpmValid
        /// rejects every negative value, so the -100 marker is caught that way.
        /// </summary>
        public const float GASTEST_TEMPERATURE_UNKNOWN = -100f;
        public const float GASTEST_RPM_UNKNOWN = -100f;

        /// <summary>
        /// Each of these text length limits is 32.
        /// </summary>
        public const short MAX_STRLEN_MAKE = 32;
        public const short MAX_STRLEN_MODEL = 32;
        public const short MAX_STRLEN_EXAMINER = 32;
        public const short MAX_STRLEN_CUSTOMER = 32;
        public const short MAX_STRLEN_VIN = 32;
        public const short MAX_STRLEN_REGO = 32;
        public const short MAX_STRLEN_SERIES = 32;
        public const float LIMIT_TEMPERATURE = 60f;
    }

    /// <summary>
    /// Wraps one float opacity. The public field val and the Value property read and write the same
    /// storage. It serializes as a single 4-byte float through EndianStream, and it converts to
    /// Absorption through Units using the supplied eopl.
    /// </summary>
    public class Opacity
    {
        public Opacity()
        {
            val = 0f;
        }

        public float Value
        {
            get { return val; }
            set { val = value; }
        }

        /// <summary>
        /// Writes exactly one single-precision value and always reports success. Read must consume
        /// it in the same position of the stream.
        /// </summary>
        public bool Write(EndianStream stream)
        {
            stream.WriteSingle(val);
            return true;
        }

        public bool Read(EndianStream stream)
        {
            val = stream.ReadSingle();
            return true;
        }

        /// <summary>
        /// Returns a new Absorption and leaves this instance unchanged. The double from Units is
        /// narrowed to float.
        /// </summary>
        public Absorption ToAbsorption(double eopl)
        {
            return new Absorption(ToAbsorption(val, eopl));
        }

        public static float ToAbsorption(float opacity, double eopl)
        {
            return (float)Units.GetAbsorption(opacity, eopl);
        }

        /// <summary>
        /// Formats with one decimal place in the current culture, for example 12.345 becomes
        /// "12.3". Absorption uses two places.
        /// </summary>
        public override string ToString()
        {
            return val.ToString("0.0");
        }

        public Opacity(float newValue)
        {
            val = newValue;
        }

        public float val;
    }

    /// <summary>
    /// Mirror of Opacity for absorption values, with the conversion in the opposite direction
    /// through Units.GetOpacity.
    /// </summary>
    public class Absorption
    {
        public Absorption()
        {
            val = 0f;
        }

        public float Value
        {
            get { return val; }
            set { val = value; }
        }

        /// <summary>
        /// Overwrites the value of an existing target rather than allocating a new object, so any
        /// other holders of that target see the change. The target must not be null.
        /// </summary>
        public void CopyTo(Absorption target) 
        {
            target.val = val;
        }

        /// <summary>
        /// The result is a fresh Opacity, and this absorption is not modified.
        /// </summary>
        public Opacity ToOpacity(double eopl)
        {
            return new Opacity(ToOpacity(val, eopl));
        }

        public static float ToOpacity(float absorption, double eopl)
        {
            return (float)Units.GetOpacity(absorption, eopl);
        }

        public override string ToString()
        {
            return val.ToString("0.00");
        }

        public Absorption(float newValue)
        {
            val = newValue;
        }

        public float val;
    }

    /// <summary>
    /// Holds the meter status as a 32-bit mask in mCode. Value exposes the same field, so setting
    /// either one replaces the whole mask.
    /// </summary>
    public class SmokeMeterStatus
    {
        public SmokeMeterStatus()
        {
            mCode = 0;
        }

        /// <summary>
        /// Returns true only when every bit of the flag is set. For example, with mCode = 0b0110,
        /// flag 0b0010 gives true and flag 0b0011 gives false. A flag value of zero always gives
        /// true, because (x &amp; 0) == 0.
        /// </summary>
        public bool HasError(SmokeMeterStatusType flag)
        {
             uint mask = (uint)flag;
             if((mCode & mask) == mask) return true;
             return false;            
        }

        public uint Value 
        { 
            get { return mCode; } 
            set { mCode = value; }
        }

        /// <summary>
        /// Tests each of the 32 single-bit values from bit 0 upward, so the descriptions come out
        /// in bit order. Only the eight flags named in the switch are reported. Bits matching none
        /// of those cases are skipped, even when GetDescription has text for them.
        /// </summary>
        public string[] ToArray()
        {
            System.Collections.Generic.List<string> errors = new System.Collections.Generic.List<string>();
            for (int i = 0; i < 32; i++)
            {
                // At i = 31, 1 << i is int.MinValue; in the default unchecked context the uint
                // cast turns it into 0x80000000, so the top bit is also tested.
                SmokeMeterStatusType flag = (SmokeMeterStatusType)(uint)(1 << i);
                switch (flag)
                { 
                    case SmokeMeterStatusType.AMBIENT_TEMP_INVALID: 
                    case SmokeMeterStatusType.DET_TEMP_INVALID: 
                    case SmokeMeterStatusType.TUBE_TEMP_INVALID: 
                    case SmokeMeterStatusType.SUPPLY_VOLT_OOR: 
                    case SmokeMeterStatusType.OPACITY_OOR: 
                    case SmokeMeterStatusType.DIRTY_WINDOWS: 
                    case SmokeMeterStatusType.FAULTY_FANS: 
                    case SmokeMeterStatusType.TEMP_SENSOR_DEAD:

                        if (HasError(flag))
                        {
                            errors.Add(GetDescription(flag));
                        }

                        break;


                    default:
                        break;
                }
            }

            return errors.ToArray();
        }

        /// <summary>
        /// Returns the prefixed text for one flag. Any value not listed, including a combination of
        /// several bits, returns an empty string with no prefix.
        /// </summary>
        public static string GetDescription(SmokeMeterStatusType flag)
        { 
            string retVal = "";

            string PREFIX_SMOKEERR = "Opacity meter: ";

            switch (flag)
            {
                case SmokeMeterStatusType.AMBIENT_TEMP_INVALID: retVal = "Ambient temperature invalid"; break;
                case SmokeMeterStatusType.DET_TEMP_INVALID: retVal = "Detector temperature invalid."; break;
                case SmokeMeterStatusType.DIRTY_WINDOWS: retVal = "Dirty window - needs cleaning"; break;
                case SmokeMeterStatusType.FAN_STOPPED: retVal = "Fan Stopped."; break;
                case SmokeMeterStatusType.FAULTY_FANS: retVal = "Faulty Fans"; break;
                case SmokeMeterStatusType.GAS_TEMP_TOO_COLD: retVal = "Temperature too cold"; break;
                case SmokeMeterStatusType.OPACITY_NON_AVAIL: retVal = "Opacity not available"; break;
                case SmokeMeterStatusType.OPACITY_OOR: retVal = "Opacity out of range"; break;
                case SmokeMeterStatusType.SAMPLE_IN_PROGRESS: retVal = "Sampling in progress"; break;
                case SmokeMeterStatusType.SUPPLY_VOLT_OOR: retVal = "Supply voltage out of range"; break;
                case SmokeMeterStatusType.TEMP_SENSOR_DEAD: retVal = "Temperature sensor is faulty"; break;
                case SmokeMeterStatusType.TRANSDUCER_IN_STANDBY: retVal = "Transducer is in standby"; break;
                case SmokeMeterStatusType.TRIG_ACTIVATED: retVal = "Trigger activated"; break;
                case SmokeMeterStatusType.TUBE_TEMP_INVALID: retVal = "Tube temperature invalid"; break;
                case SmokeMeterStatusType.ZERO_RUNNING: retVal = "Zeroing"; break;
                default:
                    retVal = "";
                    break;
            }

            // The prefix is added only to non-empty text, so callers can treat an empty result as
            // "no description".
            if (retVal.Length > 0)
                retVal = PREFIX_SMOKEERR + retVal;

            return retVal;
        }

        public uint mCode;
    }

    /// <summary>
    /// Same bitmask pattern as SmokeMeterStatus, applied to battery flags held in bCode.
    /// </summary>
    public class SmokeBatteryStatus
    {
        public SmokeBatteryStatus()
        {
            bCode = 0;
        }

        public bool HasError(SmokeBatteryStatusType flag)
        {
            uint mask = (uint)flag;
            if ((bCode & mask) == mask) return true;
            return false;
        }

        public uint Value
        {
            get { return bCode; }
            set { bCode = value; }
        }

        /// <summary>
        /// Reports only AC_ERROR, BAD_BATTERY, LOW_BATTERY and NO_BATTERY, in ascending bit order,
        /// using the text from GetDescription.
        /// </summary>
        public string[] ToArray()
        {
            System.Collections.Generic.List<string> errors = new System.Collections.Generic.List<string>();
            for (int i = 0; i < 32; i++)
            {
                SmokeBatteryStatusType flag = (SmokeBatteryStatusType)(uint)(1 << i);
                switch (flag)
                {
                    case SmokeBatteryStatusType.AC_ERROR: 
                    case SmokeBatteryStatusType.BAD_BATTERY:
                    case SmokeBatteryStatusType.LOW_BATTERY:
                    case SmokeBatteryStatusType.NO_BATTERY:

                        if (HasError(flag))
                        {
                            errors.Add(GetDescription(flag));
                        }

                        break;


                    default:
                        break;
                }
            }

            return errors.ToArray();
        }

        public static string GetDescription(SmokeBatteryStatusType flag)
        {
            string retVal = "";

            string PREFIX_SMOKEERR = "Opacity meter: ";

            switch (flag)
            {
                case SmokeBatteryStatusType.BAD_BATTERY: retVal = "."; break;
                case SmokeBatteryStatusType.THRESHOLD_BATTERY: retVal = "."; break;
                case SmokeBatteryStatusType.LOW_BATTERY: retVal = ""; break;
                case SmokeBatteryStatusType.AC_ERROR: retVal = "."; break;
                default:
                    retVal = "";
                    break;
            }

            if (retVal.Length > 0)
                retVal = PREFIX_SMOKEERR + retVal;

            return retVal;
        }
        public uint bCode;
    }


    /// <summary>
    /// Snapshot of the peak smoke reading. When holdMax is on, the highest opacity seen is kept,
    /// and Clear leaves the stored values alone.
    /// </summary>
    public class SmokePeak
    {
        public SmokePeak()
        {
            opacity = new Opacity();
            absorption = new Absorption();
            holdMax = false;
            // holdMax was set to false just above, so this Clear really does zero the fields.
            Clear();
        }

        /// <summary>
        /// Clear does nothing while the peak is being held. This lets a held peak survive
        /// SmokeDataType.Clear, which calls it on every Update.
        /// </summary>
        public void Clear()
        {
            if (holdMax)
                return;

            opacity.val = 0;
            absorption.val = 0;
            status = 0;
            duration = 0;
        }

        /// <summary>
        /// The record is a float opacity, a float absorption, a status byte and a UInt16 duration,
        /// 11 bytes in all. When holding and the new opacity is strictly lower, the method returns
        /// after the first 4 bytes, leaving the other 7 unread. An equal opacity replaces the whole
        /// record.
        /// </summary>
        public bool Read(System.IO.BinaryReader stream)
        {
            float val = stream.ReadSingle();
            if (holdMax && val < opacity.val)
                return true;

            opacity.val = val;
            absorption.val = stream.ReadSingle();
            status = stream.ReadByte();
            duration = stream.ReadUInt16();
            return true;
        }

        /// <summary>
        /// The setter calls Clear before assigning the new mode, so the clear follows the old mode.
        /// Going from off to on zeroes the values first. Going from on to off keeps the held
        /// values, because Clear still sees holdMax as true.
        /// </summary>
        public bool HoldMaxPeak
        {
            get { return holdMax; }
            set { Clear(); holdMax = value; }
        }

        public Opacity opacity;
        public Absorption absorption;
        public byte status;
        public UInt16 duration;
        private bool holdMax;
    }

    /// <summary>
    /// Date, outcome and filter opacity of the last weekly check.
    /// </summary>
    public class WeeklyCheck
    {
        public WeeklyCheck()
        {
            checkDate = new DateTime();
            status = WeeklyCheckStatus.UNDEF;
            filter = new Opacity();
        }

        /// <summary>
        /// Expired when more than 604800 seconds (7 × 24 × 3600) have passed since checkDate;
        /// exactly seven days does not count as expired. A new instance holds DateTime's default of
        /// year 1, so it reports expired until checkDate is set.
        /// </summary>
        public bool IsExpired()
        { 
            bool retVal = false;
            // Raw ticks are compared without regard to DateTimeKind. A checkDate stored in UTC
            // therefore moves the expiry by the local offset from DateTime.Now.
            if (((DateTime.Now.Ticks - checkDate.Ticks) / TimeSpan.TicksPerSecond) > 604800)
            {
                retVal = true;
            }

            return retVal;
        }

        public DateTime checkDate;
        public WeeklyCheckStatus status;
        public Opacity filter;
    }

    /// <summary>
    /// One calibration point, holding a reference opacity beside the uncorrected and corrected
    /// readings.
    /// </summary>
    public class SmokeCalibPoint
    {
        public SmokeCalibPoint()
        {
            reference = new Opacity();
            uncorrected = new Opacity();
            corrected = new Opacity();
        }

        public Opacity reference;
        public Opacity uncorrected;
        public Opacity corrected;
    }

    /// <summary>
    /// Calibration record. It starts with an empty point list, an Unknown status and a
    /// calibDuration of 12.
    /// </summary>
    public class SmokeCalibData
    {
        public SmokeCalibData()
        { 
            weeklyFilter = new Opacity();
            points = new System.Collections.Generic.List<SmokeCalibPoint>();
            status = SmokeCalibResult.Unknown;
            calibDuration = 12;
        }

        public Opacity weeklyFilter;
        public System.Collections.Generic.List<SmokeCalibPoint> points;
        public SmokeCalibResult status;
        public int calibDuration;
    }

    /// <summary>
    /// Live smoke meter state, filled in from device buffers by Update and UpdateBattery and
    /// exported as delimited text.
    /// </summary>
    public class SmokeDataType
    {
        public SmokeDataType()
        {
            triggerLevel = new Opacity();
            opacity = new Opacity();
            opacity2 = new Opacity();
            peak = new SmokePeak();
            meterSerialNo = 0;
            // meterSerialNo is set before Clear, and Clear never touches it. It therefore survives
            // every Update, and only code outside this class sets it.
            Clear();
        }

        /// <summary>
        /// Resets every field that Update decodes. smokePressure starts at 100, not 0, and the peak
        /// is reset only when it is not holding. meterSerialNo and battStatus are left unchanged.
        /// </summary>
        public void Clear()
        {
            deviceVersion = 0;
            deviceSignature = "";
            benchSerialNo = "";
            checksum = 0;
            triggerLevel.val  = 0;
            opacity.val = 0;
            opacity2.val = 0;
            ambientTemperature = 0;
            gasTemperature = 0;
            tubeTemperature = 0;
            detectorTemperature = 0;
            // New status objects are allocated on each Clear. Any reference taken earlier from
            // status or lastStatus keeps the old values and is not updated by later Update calls.
            status = new SmokeMeterStatus();
            lastStatus = new SmokeMeterStatus();
            supplyVoltage = 0;
            fanSpeed = 0;
            windowFactor = 0;
            ledOffIntensity = 0;
            ledOnIntensity = 0;
            acquisitionIndex = 0;
            cmdStateZero = 0;
            cmdStateInitDetector = 0;
            cmdStateCleanRef = 0;
            cmdStateLightIntensity = 0;
            smokePressure = 100;
            fanStateSet = 0;
            statusChanged = 0;
            peak.Clear();
            endOfPrimaryData = 0;
        }

        /// <summary>
        /// Wraps the whole array, clears the state, and reads fields in a fixed order starting at
        /// offset 4, all little-endian. The offsets are: version 4, signature 8–9, serial 10–16,
        /// checksum 17, trigger 19, opacity 23, opacity2 27, temperatures 31–34, status 35,
        /// lastStatus 37, voltage 39, and so on up to the peak at 60. When the peak record is read
        /// in full, endOfPrimaryData sits at offset 71, so a shorter buffer throws
        /// EndOfStreamException.
        /// </summary>
        public void Update(byte[] bytes, int length)
        {
            System.IO.MemoryStream stream = new System.IO.MemoryStream(bytes);
            System.IO.BinaryReader br = new System.IO.BinaryReader(stream);
            Clear();
            stream.Position = 4; // skip eep version, cmdStatus;
            deviceVersion = br.ReadSingle();
            // The two signature bytes become decimal text joined by a comma. For example, bytes 3
            // and 17 become "3,17".
            deviceSignature = br.ReadByte().ToString() + "," + br.ReadByte().ToString();
            byte[] makeCode = new byte[7];
            br.Read(makeCode, 0, makeCode.Length);

            // detect the end
            int endStr = 0;

            // Sets endStr to the index of the first zero byte. For example, 'A','B',0,… gives
            // endStr = 2 and the serial "AB", while a leading zero gives an empty serial.
            for (int i = 0; i < makeCode.Length; i++)
            {
                if (makeCode[i] == 0)
                {
                    endStr = i;
                    break;
                }
                else endStr = i;
            }

            // Decodes the bytes as Windows-1252. On .NET Core-based runtimes this code page exists
            // only after CodePagesEncodingProvider has been registered.
            benchSerialNo = System.Text.Encoding.GetEncoding(1252).GetString(makeCode, 0, endStr);
            checksum = br.ReadUInt16();
            triggerLevel.val = br.ReadSingle();
            opacity.val = br.ReadSingle();
            opacity2.val = br.ReadSingle();
            ambientTemperature = br.ReadByte();
            gasTemperature = br.ReadByte();
            tubeTemperature = br.ReadByte();
            detectorTemperature = br.ReadByte();
            // Both status words are read as 16 bits, so after an Update only bits 0–15 of each
            // mask can be set.
            status.Value = br.ReadUInt16();
            lastStatus.Value = br.ReadUInt16();
            supplyVoltage = br.ReadSingle();
            fanSpeed = br.ReadInt16();
            windowFactor = br.ReadByte();
            ledOffIntensity = br.ReadInt16();
            ledOnIntensity = br.ReadInt16();
            acquisitionIndex = br.ReadInt16();
            cmdStateZero = br.ReadByte();
            cmdStateInitDetector = br.ReadByte();
            cmdStateCleanRef = br.ReadByte();
            cmdStateLightIntensity = br.ReadByte();
            smokePressure = br.ReadUInt16();
            fanStateSet = br.ReadByte();
            statusChanged = br.ReadByte();
            // Reads from the same reader, so the number of bytes it consumes decides where
            // endOfPrimaryData is read from.
            peak.Read(br);
            endOfPrimaryData = br.ReadByte();
            br.Close();
            stream.Close();
        }

        /// <summary>
        /// Reads one battery status byte at offset 1, so the buffer needs at least 2 bytes. It does
        /// not call Clear, so the other decoded fields keep their values.
        /// </summary>
        public void UpdateBattery(byte[] bytes, int length)
        {
            System.IO.MemoryStream stream = new System.IO.MemoryStream(bytes);
            System.IO.BinaryReader br = new System.IO.BinaryReader(stream);
            stream.Position = 1; // skip cmd
            battStatus.Value = br.ReadByte();
            br.Close();
            stream.Close();
        }

        /// <summary>
        /// Same all-bits-set test as SmokeMeterStatus.HasError, applied to the current status word.
        /// </summary>
        public bool HasStatusFlag(SmokeMeterStatusType flag)
        {
            uint mask = (uint)flag;
            if ((status.Value & mask) == mask) return true;
            return false;
        }

        /// <summary>
        /// Assigning replaces the object that Clear and Update work on. A null value would make the
        /// next Clear or Update throw.
        /// </summary>
        public SmokePeak Peak
        {
            get { return peak; }
            set { peak = value; }
        }

        /// <summary>
        /// The column order matches ToString(string), so both must be called with the same
        /// separator for the columns to line up.
        /// </summary>
        public static string GetHeaderLine(string separatingChar)
        {
            return "Smoke Meter SN#" + separatingChar + "Smoke Bench SN#" + separatingChar + "Window Factor" + separatingChar
                + "Volt" + separatingChar
                + "Ambient" + separatingChar + "Gas Temp" + separatingChar + "Detector Temp" + separatingChar + "Tube Temp" + separatingChar
                + "Status" + separatingChar + "Filtered Opacity" + separatingChar + "Raw Opacity" + separatingChar + "Peak Smoke";
        }

        /// <summary>
        /// The status mask is cast to 16 bits for output. Byte temperatures formatted with "0.0"
        /// always end in ".0". Numbers use the current culture, so the decimal mark follows it. The
        /// last column is the peak opacity.
        /// </summary>
        public string ToString(string separatingChar)
        {
            UInt16 STS = (UInt16)this.status.Value;

            return this.meterSerialNo.ToString() + separatingChar
                + this.benchSerialNo + separatingChar + this.windowFactor.ToString("0.0") + separatingChar
                + this.supplyVoltage.ToString("0.00") + separatingChar
                + this.ambientTemperature.ToString("0.0") + separatingChar + this.gasTemperature.ToString("0.00") + separatingChar + this.detectorTemperature.ToString("0.0") + separatingChar + this.tubeTemperature.ToString("0.0") + separatingChar
                + STS.ToString() + separatingChar + this.opacity.val.ToString("0.00") + separatingChar + this.opacity2.val.ToString("0.00") + separatingChar + peak.opacity.val.ToString("0.00");
        }

        public long meterSerialNo;
        public float deviceVersion;
        public string deviceSignature;
        public string benchSerialNo;
        public UInt16 checksum;
        public Opacity triggerLevel;
        public Opacity opacity;
        public Opacity opacity2;
        public byte ambientTemperature;
        public byte gasTemperature;
        public byte tubeTemperature;
        public byte detectorTemperature;
        public SmokeMeterStatus status;
        public SmokeMeterStatus lastStatus;
        public SmokeBatteryStatus battStatus = new SmokeBatteryStatus();
        public float supplyVoltage;
        public Int16 fanSpeed;
        public byte windowFactor;
        public Int16 ledOffIntensity;
        public Int16 ledOnIntensity;
        public Int16 acquisitionIndex;
        public byte cmdStateZero;
        public byte cmdStateInitDetector;
        public byte cmdStateCleanRef;
        public byte cmdStateLightIntensity;
        public UInt16 smokePressure;
        public byte fanStateSet;
        public byte statusChanged;
        private SmokePeak peak;
        public byte endOfPrimaryData;
    }

    /// <summary>
    /// One snapshot of gas bench readings as public floats, plus three Opacity objects for the
    /// smoke values. The default constructor zeroes every reading.
    /// </summary>
    public class GasBenchDataType
    {
        public GasBenchDataType() {
            Co = 0;
            Co2 = 0;
            O2 = 0;
            Hc = 0;
            Nox = 0;
            Lambda = 0;
            Pef = 0;
            Rpm = 0;
            Oil = 0;
            DetectorTemp = 0;
            AmbientTemp = 0;
            GasPressure = 0;
            VacuumPressure = 0;
            O2Volt = 0;
            WarmUp = 0;
            Afr = 0;
            SmokeOpacity = new Opacity();
            SmokeOpacity2 = new Opacity();
            SmokeDelta = new Opacity();
        }

        public GasBenchDataType(GasBenchDataType source)
        {
            Co = 0;
            Co2 = 0;
            O2 = 0;
            Hc = 0;
            Nox = 0;
            Lambda = 0;
            Pef = 0;
            Rpm = 0;
            Oil = 0;
            DetectorTemp = 0;
            AmbientTemp = 0;
            GasPressure = 0;
            VacuumPressure = 0;
            O2Volt = 0;
            WarmUp = 0;
            Afr = 0;
            SmokeOpacity = new Opacity();
            SmokeOpacity2 = new Opacity();
            SmokeDelta = new Opacity();
        }

        /// <summary>
        /// Updates the smoothed change in opacity, then stores the new value. A falling reading, or
        /// a stored delta below 1, takes the raw change. Otherwise the new change is averaged with
        /// the stored one. For example, opacity 10 and delta 2 with a new reading of 14 gives (4 +
        /// 2) / 2 = 3, and a new reading of 8 sets the delta to -2.
        /// </summary>
        public void SetOpacity(float newOpacity)
        {
            float delta = newOpacity - SmokeOpacity.val;

            if (SmokeDelta.val < 1f || delta < 0) SmokeDelta.val = delta;
            else SmokeDelta.val = (delta + SmokeDelta.val) / 2;

            SmokeOpacity.val = newOpacity;
        }

        /// <summary>
        /// Valid only when -100 &lt; Oil &lt; 130, with both ends excluded. For example, -100 (the
        /// unknown marker) and 130 fail, while 129.9 passes.
        /// </summary>
        public bool IsTemperatureValid()
        {
            if (Oil <= GasTypes.GASTEST_TEMPERATURE_UNKNOWN || Oil >= GasTypes.OILTEMP_VALID_MAX) return false; else return true;
        }

        /// <summary>
        /// Zero counts as valid. Any negative value, including the -100 unknown marker, is
        /// rejected.
        /// </summary>
        public bool IsRpmValid()
        {
            if (Rpm < 0) return false; else return true;
        }

        /// <summary>
        /// The accepted air–fuel ratio range is 0 to 45 inclusive.
        /// </summary>
        public bool IsAfrValid()
        {
            if (this.Afr < 0 || this.Afr > 45) return false; else return true;
        }

        /// <summary>
        /// The accepted range is 0.33 to 3 inclusive, so the constructor's default of 0 counts as
        /// invalid.
        /// </summary>
        public bool IsLambdaValid()
        {
            if (this.Lambda < 0.33f || this.Lambda > 3) return false; else return true;
        }


        /// <summary>
        /// The column order matches ToString(string). WarmUp has no column in either one.
        /// </summary>
        public static string GetHeaderLine(string separatingChar)
        {
            return "Co (%)" + separatingChar + "Co2 %" + separatingChar + "O2 %" + separatingChar + "HC ppm" + separatingChar + "Nox ppm" + separatingChar + "Lambda" + separatingChar + "Pef" + separatingChar + "Rpm" + separatingChar + "Oil Temp (deg)"
                + separatingChar + "DetectorTemp" + separatingChar + "AmbientTemp" + separatingChar + "GasPressure" + separatingChar + "VacuumPressure" + separatingChar + "O2Volt" + separatingChar + "Afr"
                + separatingChar + "SmokeOpacity" + separatingChar + "SmokeOpacity2" + separatingChar + "SmokeDelta";
        }

        /// <summary>
        /// Each column uses its own fixed precision, for example three decimals for Co, Lambda, Pef
        /// and Afr and none for Hc, Nox and Rpm. Numbers use the current culture.
        /// </summary>
        public string ToString(string separatingChar)
        {
            string strN2 = "0.00";
            string strN1 = "0.0";

            return this.Co.ToString("0.000") + separatingChar
                + Co2.ToString("0.00") + separatingChar + O2.ToString("0.00") + separatingChar
                + Hc.ToString("0") + separatingChar + Nox.ToString("0") + separatingChar + Lambda.ToString("0.000") + separatingChar + Pef.ToString("0.000") + separatingChar + Rpm.ToString("0") + separatingChar + Oil.ToString(strN2) + separatingChar
                + DetectorTemp.ToString("0") + separatingChar + AmbientTemp.ToString("0") + separatingChar + GasPressure.ToString(strN1) + separatingChar + VacuumPressure.ToString(strN1) + separatingChar + O2Volt.ToString(strN2) + separatingChar + Afr.ToString("0.000")
                + separatingChar + SmokeOpacity.val.ToString(strN1) + separatingChar + SmokeOpacity2.val.ToString(strN1) + separatingChar + SmokeDelta.val.ToString(strN1);
        }

        public float Co;
        public float Co2;
        public float O2;
        public float Hc;
        public float Nox;
        public float Lambda;
        public float Pef;
        public float Rpm;
        public float Oil;
        public float DetectorTemp;
        public float AmbientTemp;
        public float GasPressure;
        public float VacuumPressure;
        public float O2Volt;
        public float WarmUp;
        public float Afr;
        public Opacity SmokeOpacity;
        public Opacity SmokeOpacity2;
        public Opacity SmokeDelta;
    }

    /// <summary>
    /// Bench status held as one byte per condition, all zero after construction.
    /// </summary>
    public class GasBenchStatusType
    {
        public GasBenchStatusType()
        {
            zero_progress = 0;
            zero_required = 0;
            warmup_progress = 0;
            calib_in_progress = 0;
            calib_required = 0;
            pressure_range = 0;
            ambient_temp_range = 0;
            detector_temp_range = 0;
            hc_range = 0;
            co_range = 0;
            co2_range = 0;
            o2_range = 0;
            nox_range = 0;
            oil_temp_range = 0;
            rpm_range = 0;
            vacuum_range = 0;
            pump1 = 0;
            pump2 = 0;
            solenoid1 = 0;
            solenoid2 = 0;
            vacuum_switch = 0;
            co3digit = 0;
            hc_propane = 0;
            channel_error = 0;
            eeprom_failed = 0;
            bad_o2_sensor = 0;
            detector_low_signal = 0;
            bad_nox_sensor = 0;
            initial_zero_progress = 0;
            new_gas_data = 0;
            new_rpm_data = 0;
            lamp_error = 0;
            lambda_range = 0;
            afr_range = 0;
            smoke_disconnected = 0;
        }
#pragma warning disable 649
        public byte zero_progress;
        public byte zero_required;
        public byte warmup_progress;
        public byte calib_in_progress;
        public byte calib_required;

        public byte pressure_range;
        public byte ambient_temp_range;
        public byte detector_temp_range;
        public byte hc_range;
        public byte co_range;
        public byte co2_range;
        public byte o2_range;
        public byte nox_range;
        public byte oil_temp_range;
        public byte rpm_range;
        public byte vacuum_range;

        public byte pump1;
        public byte pump2;
        public byte solenoid1;
        public byte solenoid2;
        public byte vacuum_switch;
        public byte co3digit;
        public byte hc_propane;
        public byte channel_error;
        public byte eeprom_failed;

        public byte bad_o2_sensor;
        public byte detector_low_signal;
        public byte bad_nox_sensor;
        public byte initial_zero_progress;
        public byte new_gas_data;
        public byte new_rpm_data;

        public byte lamp_error;
        public byte lambda_range;
        public byte afr_range;
        public byte smoke_disconnected;
#pragma warning restore 649
    }

    /// <summary>
    /// Each array holds five entries; every m starts at 1 and every c at 0.
    /// </summary>
    public class GasBenchOffsetFormulaType
    {
        public GasBenchOffsetFormulaType()
        {
            m = new float[5];
            c = new float[5];
            for (int i = 0; i < 5; i++)
            {
                m[i] = 1;
                c[i] = 0;
            }
        }

        public float[] m;
        public float[] c;
    }

    public class GasBenchOtherSettingsType
    {
        /// <summary>
        /// Default thresholds; the fan trigger (30) is set 2 above the fan stop value (28).
        /// </summary>
        public GasBenchOtherSettingsType()
        {
            o2VoltThresMin = 7f;
            o2VoltThresMax = 15f;
            fanAmbientTmpTrigger = 30f;
            fanAmbientTmpStop = 28f;
        }

        public float o2VoltThresMin;
        public float o2VoltThresMax;
        public float fanAmbientTmpTrigger;
        public float fanAmbientTmpStop;
    }

    public class BoardVersion
    {
        public BoardVersion() 
        {
            eepromVersion = 0;
            mainBoard = 0;
            rpmBoard = 0;
        }

        /// <summary>
        /// Copies all three fields from item into this instance. item must not be null.
        /// </summary>
        public void CopyFrom(BoardVersion item)
        {
            this.eepromVersion = item.eepromVersion;
            this.mainBoard = item.mainBoard;
            this.rpmBoard = item.rpmBoard;
        }

        public Byte eepromVersion;
        public Int16 mainBoard;
        public Int16 rpmBoard;
    }

    /// <summary>
    /// One recorded smoke sample: opacity, rpm and oil temperature.
    /// </summary>
    public class GTSmokeSample
    {
        public GTSmokeSample()
        {
            opacity = new Opacity();
            Clear();
        }

        /// <summary>
        /// Resets the values in place and keeps the same Opacity instance, so references to it stay
        /// valid.
        /// </summary>
        public void Clear()
        {
            opacity.val = 0;
            rpm = 0;
            oilTemperature = 0;
        }

        /// <summary>
        /// The written layout is a 4-byte opacity followed by two Int32 values, 12 bytes in all.
        /// Read consumes them in exactly this order.
        /// </summary>
        public bool Write(EndianStream stream)
        {
            opacity.Write(stream);
            stream.WriteInt32(rpm);
            stream.WriteInt32(oilTemperature);
            return true;
        }

        public bool Read(EndianStream stream) 
        {
            opacity.Read(stream);
            rpm = stream.ReadInt32();
            oilTemperature = stream.ReadInt32();
            return true;
        }

        public System.Int32 rpm;
        public System.Int32 oilTemperature;
        public Opacity opacity;
    }
}
