using System;

namespace AutoGasLib
{
    /// <summary>
    /// Test Program Mode.
    /// </summary>
    public enum GTMode : byte {
        /// <summary>
        /// Values are fixed numeric codes; renumbering changes what is stored or exchanged as a
        /// byte.
        /// </summary>
        NOTEST = 0,
        GASTEST = 1,
        CALIBRATIONTEST = 2
    } ;

    /// <summary>
    /// Type of Engine.
    /// </summary>
    public enum GTEngineType : byte {
        /// <summary>
        /// The numeric value equals the cylinder count, e.g. FOUR_CYLINDER is 4, so a count can be
        /// cast directly; UNKNOWN is 0.
        /// </summary>
        UNKNOWN = 0,
        ONE_CYLINDER = 1,
        TWO_CYLINDER = 2,
        THREE_CYLINDER = 3,
        FOUR_CYLINDER = 4,
        FIVE_CYLINDER = 5,
        SIX_CYLINDER = 6,
        SEVEN_CYLINDER = 7,
        /// <summary>
        /// Members from eight cylinders up are spelt CYCLINDER; renaming them breaks every caller
        /// that uses the current names.
        /// </summary>
        EIGHT_CYCLINDER = 8,
        NINE_CYCLINDER = 9,
        TEN_CYCLINDER = 10,
    };

    /// <summary>
    /// Type of Engine Fuel.
    /// </summary>
    public enum GTFuelType : byte {
        UNKNOWN = 0,
        PETROL = 1,
        LPG = 2,
        CNG = 3,
        DIESEL = 4,
        HYBRID = 5,
        OTHER = 6,
    };

    /// <summary>
    /// Diesel Smoke Level.
    /// </summary>
    public enum GTSmokeType : byte {
        /// <summary>
        /// BLACK is 0, so a zeroed byte reads as BLACK rather than UNDEF; UNDEF is 255.
        /// </summary>
        BLACK = 0,
        BLUE = 1,
        NONE = 2,
        NORMAL = 3,
        NOT_NORMAL = 4,
        UNDEF = 255
    };

    /// <summary>
    /// Motor Vehicle Method.
    /// </summary>
    public enum GTMethod : byte {
        Unknown = 0,
        AustralianBasic = 1,
        EuropeanVosa = 2,
        SmokeTest = 3,
        Combo = 4,
        Smoke = SmokeTest, Idle = EuropeanVosa, TEST_METHOD_OPACITY = SmokeTest, TEST_METHOD_GAS_AND_OPACITY = Combo
    };

    /// <summary>
    /// Result From Motor Vehicle Inspection.
    /// </summary>
    public enum GTResult : byte {
        /// <summary>
        /// FAIL is 0 and PASS is 1, so a zeroed result reads as FAIL; UNKNOWN is 255 rather than 0.
        /// </summary>
        FAIL = 0,
        PASS = 1,
        VOID = 2,
        ABORT = 3,
        UNKNOWN = 255,
        FAILED = FAIL, UNDEFINED = UNKNOWN,
    };

    /// <summary>
    /// Yearly Division of the Mortor Vehicle's Make Date.
    /// </summary>
    public enum GTYearDiv : byte {
        /// <summary>
        /// Newer vehicles have lower values: AFTER_2002 is 0 and BEFORE_1975 is 4.
        /// </summary>
        AFTER_2002 = 0,
        BTW_1992_2002 = 1,
        BTW_1986_1992 = 2,
        BTW_1975_1986 = 3,
        BEFORE_1975 = 4,
        /// <summary>
        /// COUNT is 5, the number of real divisions before it, and can size a table indexed by this
        /// enum; new divisions go before COUNT.
        /// </summary>
        COUNT = 5,
        UNDEF = 255
    }

    /// <summary>
    /// Type of RPM Prompt Command.
    /// </summary>
    public enum GTRpmType : byte {
        /// <summary>
        /// Values are not contiguous: 1 is unused, Unknown is 0xFF, and OBD_Engine and Manual sit
        /// at 0x40 and 0x80.
        /// </summary>
        Battery = 0,
        InductivePickup = 2,
        Accelerometer = 3,
        Unknown = 0xFF,
        OBD_Engine = 0x40,
        /// <summary>
        /// Manual is 0x80 and ManualPrompt is 0x81, so both carry the 0x80 bit.
        /// </summary>
        Manual = 0x80,
        ManualPrompt = 0x81,
        Auto = Unknown
    };

    /// <summary>
    /// Method of Loading Engine Speed During RPM Checking.
    /// </summary>
    public enum GTMethodOfLoading : byte
    {
        None = 0,
        TorqueStall = 1
    };

    /// <summary>
    /// Status of Test.
    /// </summary>
    public enum GTTestStatus : byte {
        /// <summary>
        /// Values are not in workflow order: ABORT is 1, RUNNING is 2, COMPLETE is 3 and
        /// ABORT_KEEP_RESULT is 4.
        /// </summary>
        UNKNOWN = 0,
        COMPLETE = 3,
        RUNNING = 2,
        ABORT = 1,
        ABORT_KEEP_RESULT = 4,
        TEST_RECORD_SUBMITTED = 5, TEST_STATUS_PUBLISHED = TEST_RECORD_SUBMITTED,
    };

    /// <summary>
    /// Type of Test According to Method of Sampling.
    /// </summary>
    public enum GTMethodOfSampling : byte
    {
        None = 0,
        Direct = 1,
    };

    /// <summary>
    /// Engine Stroke Value.
    /// </summary>
    public enum GTEngineStroke : byte
    {
        /// <summary>
        /// The value equals the stroke count, so 2 and 4 are the only valid values and 0 is not a
        /// member.
        /// </summary>
        TWO_STROKE = 2,
        FOUR_STROKE = 4,
    };

    /// <summary>
    /// Type of Test .
    /// </summary>
    public enum GTProcedure : byte
    {
        /// <summary>
        /// Petrol procedures use 0 to 5 and smoke procedures use 30 and up; Unknown is 0xFF.
        /// </summary>
        NonCatalyst = 0, // AS-3890 1993 - 1 Core Speed with Accelerometer
        Catalyst = 1, // AS-3890 1993 - Normal Idle and Fast Idle without Accelerometer
        BasicEmissionTest = 2,
        Visual = 3,
        AUBasic = 4, // AS-3890 1997 - Normal Idle and Fast Idle Speed with Accelerometer
        PCBased = 5, // Manufactured Instructed and Limit Values
        SmokeNonTurbo = 30,
        SmokeTurbo = 31,
        SmokeFastPass = 32,
        SmokeRPC1 = 33,
        SmokeRPC2 = 34,
        SmokeRPC3 = 35,
        SmokeRPC4 = 36,
        /// <summary>
        /// SmokeVisual is 40, outside the 30 to 36 run of the other smoke procedures.
        /// </summary>
        SmokeVisual = 40,
        Unknown = 0xFF,
        Idle = NonCatalyst, BspokeVin = SmokeNonTurbo, SmokeDiesel = SmokeVisual, MtecDieselSmoke = PCBased
    };

    /// <summary>
    /// Method of Motor Vehicle Registration.
    /// </summary>
    public enum GTRegoType : byte
    {
        NumberPlate = 0,
        PlantNumber = 1,
    }

    /// <summary>
    /// Correletion Model.
    /// </summary>
    public enum GTCorrelationMode : byte
    {
        None = 0,
        SmokeCorrelation = 1,
        GasCorrelation = 2,
    }

    /// <summary>
    /// Catalyst Type of Motor Vehicle.
    /// </summary>
    public enum GTCatalystType : byte
    {
        NoCatalyst = 0,
        Catalyst = 1,
        CatalystFastIdleTest = 2
    }

    /// <summary>
    /// Condition of Idle Speed.
    /// </summary>
    public enum GTIdleSpeedCheck : byte
    {
        NORMAL = 0,
        NOT_NORMAL = 1,
        TOO_FAST = 2,
        TOO_SLOW = 3,
        UNDEF = 0xFF,
    }

    /// <summary>
    /// Hot/Cold Temperature Check.
    /// </summary>
    public enum GTTempCheckType : byte
    {
        GAUGE = 0,
        FANON = 1,
        PIPEHOT = 2,
        SENSOR = 3,
        UNDEF = 0xFF,
        None = UNDEF,
    }

}
