/*
 * Declares the smoke meter status and battery bit masks, the single-byte command and return codes
 * for the meter, calibration results and steps, smoke units, and the license record types. The two
 * status enums are uint masks with one bit per condition. SmokemeterCmd values are byte codes,
 * most of them written as ASCII characters. LicenseItems holds an array of LicenseItem records
 * together with a separate count.
 */
using System;
using System.Collections.Generic;

namespace AutoGasLib
{
    /// <summary>
    /// Status Code for Diesel Smoke Sensor.
    /// </summary>
    public enum SmokeMeterStatusType : uint
    {
        /// <summary>
        /// Bits 0 to 15 each mark one condition, and UNDEFINED (0) means none is set.
        /// SMOKEMTR_STATUS_REQ_SMOKE_TOKEN shares bit 14 with UNUSED, so testing either name tests
        /// the same bit.
        /// </summary>
        UNDEFINED               = 0u,
        AMBIENT_TEMP_INVALID    = 0x00000001u,
        DET_TEMP_INVALID        = 0x00000002u,
        TUBE_TEMP_INVALID       = 0x00000004u,
        SUPPLY_VOLT_OOR         = 0x00000008u,
        FAN_STOPPED             = 0x00000010u,
        OPACITY_OOR             = 0x00000020u,
        OPACITY_NON_AVAIL       = 0x00000040u,
        TRANSDUCER_IN_STANDBY   = 0x00000080u,
        ZERO_RUNNING            = 0x00000100u,
        DIRTY_WINDOWS           = 0x00000200u,
        SAMPLE_IN_PROGRESS      = 0x00000400u,
        TRIG_ACTIVATED          = 0x00000800u,
        FAULTY_FANS             = 0x00001000u,
        GAS_TEMP_TOO_COLD       = 0x00002000u,
        UNUSED                  = 0x00004000u,
        TEMP_SENSOR_DEAD        = 0x00008000u,
        SMOKEMTR_STATUS_REQ_SMOKE_TOKEN = UNUSED,
    }

    /// <summary>
    /// There are six single-bit conditions, in bits 0 to 5; for example, 0x14 holds both
    /// LOW_BATTERY (0x04) and AC_PLUG (0x10).
    /// </summary>
    public enum SmokeBatteryStatusType : uint
    {
        UNDEFINED = 0u,
        BAD_BATTERY = 0x00000001u,
        THRESHOLD_BATTERY = 0x00000002u,
        LOW_BATTERY = 0x00000004u,
        AC_ERROR = 0x00000008u,
        AC_PLUG = 0x00000010u,
        NO_BATTERY = 0x00000020u,
    }

    /// <summary>
    /// Type of Command Sending to Smoke Meter.
    /// </summary>
    public enum SmokemeterCmd : byte {
        /// <summary>
        /// Each code is one byte, and a character literal gives its ASCII value. Two codes, 0x8A
        /// and 0x8B, lie above the ASCII range.
        /// </summary>
        SM_CMD_VERSIONNO                    = (Byte)'v',
        SM_CMD_CHECKSUM                     = (Byte)'y',
        SM_CMD_NONFILTERED_OPACITY          = (Byte)0x8B,
        SM_CMD_FILTERED_OPACITY             = (Byte)'u',
        SM_CMD_ZERO                         = (Byte)'l',
        SM_CMD_MEASUREMENT_TABLE            = (Byte)'o',
        SM_CMD_SET_OPACITY_THRESH           = (Byte)'z',
        SM_CMD_ARM_FOR_SAMPLING             = (Byte)'a',
        SM_CMD_TRIG_FOR_SAMPLING            = (Byte)'t',
        SM_CMD_STOP_SAMPLING                = (Byte)'q',
        SM_CMD_READ_EEPROM                  = (Byte)'m',
        SM_CMD_WRITE_EEPROM                 = (Byte)'n',
        SM_CMD_INTENSITY_OF_LIGHT_SRC       = (Byte)'c',
        SM_CMD_DRIVE_FAN                    = (Byte)'s',
        SM_CMD_MEASUREMENT_FILTER           = (Byte)'e',
        SM_CMD_MIN_GAS_TEMPERATURE          = (Byte)'h',
        SM_CMD_MAX_SOOTING_OPTICAL          = (Byte)'k',
        SM_CMD_OPACITY_CURVE_SEGMENT        = (Byte)0x8A,
        SM_CMD_CURR_FACTOR_ACQ              = (Byte)'w',
        SM_CMD_SMOKE_PEAK_VALUE             = (Byte)'b',
        SM_CMD_VARIOUS_INTERNAL_DATA        = (Byte)'U',
        SM_CMD_ADJUST_DETECTOR_GAIN         = (Byte)'d',
        SM_CMD_GAS_PRESSURE                 = (Byte)'p',
        SM_CMD_NAK                          = (Byte)0x15,
        SM_CMD_SET_CLEAN_REF                = (Byte)'i',
        /// <summary>
        /// SM_CMD_ADJUST_DETECTOR_GAIN and SM_CMD_INIT_DETECTOR are both 'd', and
        /// SM_CMD_INTENSITY_OF_LIGHT_SRC and SM_CMD_INIT_50PERCENT are both 'c'. Each pair sends
        /// the same byte, and the two names in a pair cannot be used as separate switch cases.
        /// </summary>
        SM_CMD_INIT_DETECTOR                = (Byte)'d',
        SM_CMD_INIT_50PERCENT               = (Byte)'c',
    };

    /// <summary>
    /// Return status sending by Diesel Smoke Sensor.
    /// </summary>
    public enum SmokemeterRtn : byte {
        /// <summary>
        /// SM_RTN_ERROR is 0, so a default SmokemeterRtn reads as an error rather than OK.
        /// </summary>
        SM_RTN_OK                   = 0x01,
        SM_RTN_ERROR                = 0x00,
        SM_RTN_DEVICE_NOT_CONNECTED = 0x02,
        SM_RTN_TIMEOUT_REACHED      = 0x03,
        SM_RTN_NAK_RECEIVED         = 0x04,
        SM_RTN_ZEROING_FAILED       = 0x05,
        SM_RTN_TEMPSENSOR_DEAD      = 0x06,
        SM_RTN_TEST_RUN_FAILED      = 0x07,
        SM_RTN_ABORTED              = 0x08,

        /// <summary>
        /// The SI_RTN_ names repeat values 0 to 2 of the SM_RTN_ set. SMOKEMTR_RTN_NONE (0xFF) is
        /// the only value outside 0 to 8.
        /// </summary>
        SI_RTN_OK                   = 0x01,
        SI_RTN_ERROR                = 0x00,
        SI_RTN_NOT_CONNECTED        = 0x02,
        SMOKEMTR_RTN_NONE = 0xFF, SMOKEMTR_RTN_OK = SM_RTN_OK,
    };

    /// <summary>
    /// Calibration result of Diesel Smoke Sensor.
    /// </summary>
    public enum SmokeCalibResult : byte
    {
        Unknown = 0,
        Pass = 1,
        Failed = 2
    }

    /// <summary>
    /// No values are given, so members count up from 0 in declaration order, from UserInputs at 0
    /// to PrintReport at 16. Adding or moving a member renumbers every later one and changes what
    /// any stored step number means.
    /// </summary>
    public enum SmokeCalibStepType
    {
        UserInputs,
        ConnectionCheck,
        MeterReadyCheck,
        CleanSmokeBench,
        RemoveFilter,
        ZeroSmoke1,
        CmdDetectorInitialise,
        ZeroSmoke2,
        CmdSetReference,
        ZeroSmoke3,
        CheckDirtiness,
        InsertFilter1,
        InsertFilter2,
        InsertFilter3,
        Result,
        ApplyCalibration,
        PrintReport,
        /// <summary>
        /// These aliases reuse CleanSmokeBench (3) and InsertFilter1 to InsertFilter3 (11 to 13).
        /// </summary>
        SMOKECALIB_FILTER_INS = CleanSmokeBench, SMOKECALIB_FILTER1 = InsertFilter1, SMOKECALIB_FILTER2 = InsertFilter2, SMOKECALIB_FILTER3 = InsertFilter3
    };

    /// <summary>
    /// Units for Smoke Value.
    /// </summary>
    public enum SmokeUnit : byte
    {
        /// <summary>
        /// Coefficient is a third name for Absorption (2), and Undefined (0) is the default.
        /// </summary>
        Undefined = 0,
        Opacity = 1,
        Absorption = 2,
        SmokeUnitOpacity = Opacity, SmokeUnitAbsorp = Absorption, Coefficient = Absorption
    };

    /// <summary>
    /// A default LicenseItem has serialNo 0 and a null activationCode.
    /// </summary>
    public struct LicenseItem {
        public int serialNo;
        public string activationCode;
    };

    /// <summary>
    /// Unit Registration Type.
    /// </summary>
    public enum LicenseType : byte {
        /// <summary>
        /// The three codes are not in numeric order: EMISSION_DATABASE (0x0D) lies between the
        /// other two.
        /// </summary>
        GAS_ANALYSER_SOFTWARE = 0x0C,
        GAS_ANALYSER_CALIBRATOR = 0x0E,
        EMISSION_DATABASE = 0x0D
    };

    /// <summary>
    /// List of Activation Code Issued for Sensor Calibration.
    /// </summary>
    public struct LicenseItems
    {
        /// <summary>
        /// Nothing here ties count to items.Length, and a default LicenseItems has items null and
        /// count 0. A loop over it must therefore check items for null and keep its index below
        /// both count and items.Length.
        /// </summary>
        public LicenseItem[] items;
        public int count;
    }
}
