/*
 * Declares the enums for error bits, event kinds, reading fields, status bits, test steps, report
 * copies, sampling methods, step states, UI element styles, activation state and weekly check
 * results. GasErrorCode and GasStatusCode are uint masks in which each member is one bit, so
 * several conditions can be held in one value and tested with a bitwise AND. The others are plain
 * codes, several of them with alias names sharing a value. Neither mask enum carries the Flags
 * attribute, so ToString on a combined value gives a number rather than a list of names.
 */
using System;

namespace AutoGasLib
{
    /// <summary>
    /// Gas Unit Module Error Codes.
    /// </summary>
    public enum GasErrorCode : uint
    {
        /// <summary>
        /// Each member is a single bit, from bit 0 up to bit 18. For example, 0x00008800 holds
        /// PRINTER (0x800) and NO_PAPER (0x8000), so (code &amp; GasErrorCode.NO_PAPER) != 0 is
        /// true for it. A value of 0 means no bit is set and has no name.
        /// </summary>
        RTCFAIL = 0x00000001,
        CALEXPIRED = 0x00000002,
        LOCKED = 0x00000004,
        GASBENCH = 0x00000008,
        LEAKTEST = 0x00000010,
        HCTEST = 0x00000020,
        ZEROTEST = 0x00000040,
        O2SENSOR = 0x00000080,
        NOXSENSOR = 0x00000100,
        RPMBOARD = 0x00000200,
        LEDBOARD = 0x00000400,
        PRINTER = 0x00000800,
        GASEEPROM = 0x00001000,
        GASCHANNEL = 0x00002000,
        WEEKLYCHECK = 0x00004000,
        NO_PAPER = 0x00008000,
        DATAFLASH = 0x00010000,
        ZIGBEE = 0x00020000,
        BLUETOOTH = 0x00040000,
    }

    /// <summary>
    /// Event Code in Gas Event Log.
    /// </summary>
    public enum GasEventType
    {
        /// <summary>
        /// GET and CLEAR reuse 0 and 1, and the EVENT_ names repeat values 0, 2, 3 and 4, so a
        /// stored number converts back to whichever name ToString picks, not necessarily the one
        /// that was written.
        /// </summary>
        Started = 0,
        Finished = 1,
        Aborted = 2,
        Passed = 3,
        Failed = 4,
        GET = Started, CLEAR = Finished,
        EVENT_INPROGRESS = Started, EVENT_ABORTED = Aborted, EVENT_PASSED = Passed, EVENT_FAILED = Failed
    }

    /// <summary>
    /// Field Code for Gas Readings.
    /// </summary>
    public enum GasFields : byte
    {
        /// <summary>
        /// UNDEF is 0xFF, so default(GasFields) is CO2 (0), not UNDEF; an unset field must be given
        /// UNDEF explicitly.
        /// </summary>
        UNDEF = 0xFF,
        CO2 = 0,
        CO = 1,
        O2 = 2,
        HC = 3,
        RPM = 4,
        PEF = 5,
        LAMBDA = 6,
        AFR = 7,
        NOX = 8,
        OIL = 9,
        SMOKEOPACITY = 10,
        SMOKEABSORPTION = 11,
        OPACITY_MEAN = 12,
        ABSORPT_MEAN = 13,
        CO_PPM = 14,
        DPM_MAX = 15,
        DPM_AVG = 16,
        DPM_OPACITY = 17,
        DPM_ABSORP = 18,
        ATQ_NUMBER = 19,
        /// <summary>
        /// These aliases point at CO, CO2, HC, SMOKEABSORPTION (11), CO_PPM and SMOKEOPACITY (10),
        /// so SMOKE and OPACITY select different readings.
        /// </summary>
        SN_CO = CO, SN_CO2 = CO2, SN_HC = HC,
        SMOKE = SMOKEABSORPTION, COCOR = CO, COASPPM = CO_PPM, OPACITY = SMOKEOPACITY
    };

    /// <summary>
    /// Status Code of Gas Unit Module.
    /// </summary>
    public enum GasStatusCode : uint
    {
        /// <summary>
        /// Bits 0 to 18 are used in order, bits 19 and 20 have no name, and HEATERON is bit 21.
        /// LEAKTEST, ZEROTEST, HCTEST and WEEKLYCHECK also appear in GasErrorCode at different bit
        /// positions, so a value must not be cast from one mask to the other.
        /// </summary>
        WARMUP = 0x00000001,
        LEAKTEST = 0x00000002,
        ZEROTEST = 0x00000004,
        HCTEST = 0x00000008, // Hydrocarbon Purge Test
        TEST_RUNNING = 0x00000010,
        TEST_COMPLETE = 0x00000020,
        TEST_PASSED = 0x00000040,
        PUMP = 0x00000080,
        PRINTING = 0x00000100,
        POWERMODE = 0x00000200,
        BTCONNECTING = 0x00000400,
        BOOTLOADER = 0x00000800,
        SMOKEMETER_CONNECTED = 0x00001000,
        WEEKLYCHECK = 0x00002000,
        RPM_CALIB = 0x00004000,
        OBD2_CONNECTED = 0x00008000,
        ZEROSMOKE = 0x00010000,
        SMOKE_ENABLED = 0x00020000,
        SMOKE_TRACKPEAK = 0x00040000,
        HEATERON = 0x00200000,
    };

    /// <summary>
    /// Test Step Type.
    /// </summary>
    public enum TestStepType
    {
        /// <summary>
        /// Values are spaced mostly by tens, with sub-steps such as 71 to 73 in between.
        /// SecondPrelude (131) is declared after InitIdleTest (140). Enum.GetValues returns members
        /// sorted by value, so it lists SecondPrelude first, and numeric comparisons also follow
        /// the values, not the declaration order.
        /// </summary>
        Undefined = 0,
        Warmup = 10,
        ConnectionCheck = 20,
        Purging = 25,
        FaultCheck = 30,
        LeakCheck = 40,
        Configuring = 50,
        Zeroing = 60,
        Zeroing2 = 61,
        HcCheck = 70,
        HcHangupCheck = 71,
        HcFastIdle = 72,
        HcPassMsg = 73,
        WeeklyCheck = 80,
        RunEngine = 90,
        RpmCheck = 100,
        RpmPrompt = 101,
        RpmWait = 102,
        OilTempCheck = 110,
        OilTempWait = 111,
        OilTempPrompt = 112,
        InsertGasProbe = 120,
        Prelude = 130,
        InitIdleTest = 140,
        SecondPrelude = 131,
        FastIdleTest = 150,
        FastIdleMsgManual = 151,
        FastIdle2MsgManual = 152,
        IdleTest = 160,
        IdleTestMsg = 161,
        FastIdleTest2 = 170,
        AdditionalPreconditioning = 171,
        AdditionalPreconditioningMsgManual = 172,
        IdleTest2 = 180,
        SmokeLevelCheck = 181,
        SmokeLevelCheck2 = 182,
        RemoveGasProbe = 185,
        RemoveRPMProbe = 186,
        RemoveOilTempProbe = 187,
        RemoveOilTempProbeIfHigh = 188,
        Calculate = 190,
        SaveTest = 200,
        DisplayReport = 210,
        OilLevelCheck = 220,
        CatalystStabilisation = 221,
        CatalystStabilisationMsgManual = 222,
        EnginePreConditioning = 223,
        PrintThermalOfficial = 230,
        PrintThermalClient = 231,
        PrintThermalPromptMore = 232,
        EngineConditionCheck = 240,
        EuSmokeFasTest = 241,
        EuSmokeSampling = 242,
        EuInsertSmokeProbe = 243,
        EuSmokeShowLimits = 244,
        EuSmokeIdleTest = 245,
        EuSmokeZeroDrift = 246,
        EuSmokeRemoveOilProbe = 247,
        EuSmokeRecheckConnection = 248,
    }

    /// <summary>
    /// Thermal Report Type.
    /// </summary>
    public enum ThermalReportType
    {
        GASTEST_PRINTCOPY_CUSTOMER = 0,
        GASTEST_PRINTCOPY_DUPLICATE = 1,
        GASTEST_PRINTCOPY_STATION = 2,
    }

    /// <summary>
    /// Test Step Method for Data Sampling.
    /// </summary>
    public enum TestStepSampleMethod
    {
        None = 0,
        PeakValue = 1,
        AvgOverall = 2,
        SegmentedAvg = 3,
    }

    /// <summary>
    /// Test Step State.
    /// </summary>
    public enum TestStepState
    {
        /// <summary>
        /// Init, Run and Cancel are second names for 0, 1 and 2, so Cancel equals FINISHED and this
        /// value alone cannot tell a cancelled step from a finished one.
        /// </summary>
        IDLE = 0,
        STARTED = 1,
        FINISHED = 2,
        TRANSFER = 3,
        Init = IDLE, Run = STARTED, Cancel = FINISHED,
    }

    /// <summary>
    /// Type of User Interface Elements and Styles.
    /// </summary>
    public enum UIStyle : byte
    {
        /// <summary>
        /// Each non-zero value is a single bit (1, 2, 4, 16, 32, 64, 128), and 8 is not assigned.
        /// </summary>
        None = 0,
        YesNo = 1,
        ListBox = 2,
        InputAlpha = 4,
        InputAlphaNum = 16,
        InputNumInt = 32,
        InputNumFloat = 64,
        Fuel = 128
    };

    /// <summary>
    /// Gas Unit Module Activation Status.
    /// </summary>
    public enum UNIT_ACIVATION_STATE : byte
    {
        /// <summary>
        /// LOCKED is 0, so a default activation state reads as LOCKED; UNKNOWN equals UnknownError
        /// (2).
        /// </summary>
        LOCKED = 0,
        ACTIVATED = 1,
        UnknownError = 2,
        UNKNOWN = UnknownError
    }

    /// <summary>
    /// Result of Weekly Check.
    /// </summary>
    public enum WeeklyCheckStatus : byte
    {
        /// <summary>
        /// UNDEF is 0, so an unset check result is neither PASS nor FAIL.
        /// </summary>
        UNDEF = 0,
        PASS = 1,
        FAIL = 2
    }

}
