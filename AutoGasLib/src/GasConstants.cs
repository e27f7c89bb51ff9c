/*
 * Declares the enums that give names to numeric codes: unit system, logger state, gas inlet,
 * result codes, meter kind, print controls, serial-number access mode and remote command numbers.
 * Most are byte-based, so each value must fit in 0 to 255, while GasCode and GasLoggerStatus are
 * int-based, which lets GasCode carry negative values. Many members are aliases that repeat
 * another member's value, so comparisons match by number and any alias stands for the same code.
 * Converting such a value with ToString yields only one of its names, and which one is not
 * guaranteed.
 */
using System;

namespace AutoGasLib
{
    /*
     * Metric   - (0) m/s/s/s or L/100km
     * Imperial - (1) ft/s/s/s or mpg
     */
    public enum UnitType : byte {Metric, Imperial, Celsius = Metric } ;
    
    /*
     * IDLE    - Idle state - printer, gasmeter and smokemeter not performing any function
     * LOGGING - Gas logging state
     * ERROR   - Error occurered during logging
     */
    public enum GasLoggerStatus { Idle, Logging, ErrorLogging };

    /// <summary>
    /// Gas Device Set Configuration State.
    /// </summary>
    public enum GasInletType : byte 
    {
        /// <summary>
        /// Unknown is 0xFF rather than 0, so a default or zero-initialised GasInletType reads as
        /// FreshAir, not Unknown; code that needs an explicit unknown must set it.
        /// </summary>
        Unknown = 0xFF,
        FF = Unknown,
        FreshAir = 0,
        ExhaustGas = 1,
        CalibrationGas = 2
    } ;

    /// <summary>
    /// Gas Analyzer and Smoke Meter Error Return Code.
    /// </summary>
    public enum GasCode { 
        /// <summary>
        /// Success is 1 and Failure is 0, so a default GasCode equals Failure; compare with Success
        /// instead of testing for zero.
        /// </summary>
        Success = 1,
        OK = Success, GAS_OK = Success, GC_OK = Success, R_OK = Success, COMMS_OK = Success,
        Failure = 0,
        NOT_OK = Failure, Failed = Failure, GAS_NOP = Failure,
        /// <summary>
        /// Negative values stay apart from the 0/1 outcome codes, so a test such as code &lt;=
        /// GasCode.Failure is true for Failure and for every negative code, for example Busy (-12)
        /// or NotSupported (-30).
        /// </summary>
        ConnectionLost = -10,
        NotConnected = -11,
        Busy = -12,
        /// <summary>
        /// All five names here equal Busy (-12), so a switch can use only one of them as a case
        /// label; listing two would be a duplicate case.
        /// </summary>
        MessagesWaiting = Busy, CONNECTION_BUSY = Busy, WAITING_ANSWER = Busy, COMM_INPROGRESS = Busy, GC_COMMERR = Busy,
        NotSupported = -30,
        /// <summary>
        /// Accepted and the GAS success names equal Success (1), Rejected equals Failure (0) and
        /// GASCODE_CANT_COMM_WITH_MCU equals ConnectionLost (-10); none of them adds a new value.
        /// </summary>
        Accepted = Success, GAS_CODE_OK = Success, GASCODE_SUCCESS = Success, GAS_SUCCESS = Success, Rejected = Failure, GASCODE_CANT_COMM_WITH_MCU = ConnectionLost
    };

    /// <summary>
    /// Type of Gas Analyzer, 1-For Gas Analyzer, 2-For Smoke Meter.
    /// </summary>
    public enum MeterType : byte {
        /// <summary>
        /// Values start at 1, so default(MeterType) is 0, which has no name; the same holds for
        /// PrintCmd and SMOKEMETER_SERIALNO below.
        /// </summary>
        GasAnalyser = 1,
        SmokeMeter = 2,
        GT = GasAnalyser, SM = SmokeMeter,
        mtGasAnalyser = GasAnalyser, mtSmokeMeter = SmokeMeter,
    }

    /// <summary>
    /// Type of Printer Control Command.
    /// </summary>
    public enum PrintCmd : byte {
        CONTRAST = 1,
        LINE = 2,
        FONT_LARGE = 3,
        FONT_MEDIUM = 4,
        FONT_SMALL = 5,
    } ;

    /// <summary>
    /// The four modes count from 1 to 4, and 0 has no name.
    /// </summary>
    public enum SMOKEMETER_SERIALNO: byte {
        WRITE_TO_GA_CACHE = 1,
        WRITE_TO_SMOKE_METER = 2,
        READ_FROM_GA_CACHE = 3,
        READ_FROM_SMOKE_MERTER = 4,
    }

    /// <summary>
    /// Result of Sensor Calibration Program.
    /// </summary>
    public enum GasCalibResult : byte
    {
        /// <summary>
        /// Unknown is 0, so an unset result reads as Unknown rather than Pass or Failed.
        /// </summary>
        Unknown = 0,
        Pass = 1,
        Failed = 2
    }

    /// <summary>
    /// Remote Command Code for Gas Analyzer.
    /// </summary>
    public enum GasCommand : byte
    {
        /// <summary>
        /// Values are not contiguous: the numbered groups start at 0, 20, 40, 50, 70, 90, 100, 110,
        /// 120, 150, 170, 180, 200 and 211, with unnamed gaps between them. Because the enum is
        /// byte-based, every code must stay at or below 255. A byte that falls in a gap still casts
        /// to GasCommand without error, so Enum.IsDefined is needed to reject it.
        /// </summary>
        REMOTE_CMD_SENDSTATUS = 0,
        REMOTE_CMD_TESTDATA = 1,
        REMOTE_CMD_CLEARTEST = 2,
        REMOTE_CMD_UNKNOWN_CMD = 3,
        REMOTE_CMD_TESTDATA_DETAILED = 4,
        REMOTE_CMD_DELETE_ALL_TESTS = 5,
        REMOTE_CMD_LOGIN = 6,
        REMOTE_CMD_LOGOUT = 7,
        REMOTE_CMD_TEST_START = 8,
        REMOTE_CMD_TEST_STOP = 9,
        REMOTE_CMD_TEST_STATUS = 10,
        REMOTE_CMD_LEAKTEST_RUN = 11,
        REMOTE_CMD_HCTEST_RUN = 12,
        REMOTE_CMD_ZEROTEST_RUN = 13,
        REMOTE_CMD_CALIBRATION_RUN = 14,
        REMOTE_CMD_WEEKLY_CHECK_RUN = 15,
        REMOTE_CMD_ZEROSMOKE_RUN = 16,
        REMOTE_CMD_GASBENCH_DATA = 20,
        REMOTE_CMD_GASBENCH_STATUS = 21,
        REMOTE_CMD_CTRL_PUMP = 22,
        REMOTE_CMD_CTRL_GASINLETPORT = 23,
        REMOTE_CMD_SMOKEMETER_STATUS = 24,
        REMOTE_CMD_SMOKEMETER_REQ_CMD = 25,
        REMOTE_CMD_SMOKEMETER_RESP = 26,
        REMOTE_CMD_SMOKEMETER_TRACK_PEAK = 27,
        REMOTE_CMD_SMOKEMETER_CONNECTION = 28,
        REMOTE_CMD_SMOKEMETER_SERIALNO = 29,
        REMOTE_CMD_PROMPT = 30,
        REMOTE_CMD_PC_MODE = 31,
        REMOTE_CMD_PRINT_LINE = 32,
        REMOTE_CMD_SMOKE_BATTERY_STATUS = 33,
        REMOTE_CMD_ICAL_INSTALL_NEW_O2_SENSOR = 40,
        REMOTE_CMD_ICAL_INSTALL_NEW_NOX_SENSOR = 41,
        REMOTE_CMD_ICAL_RESTORE_EEPROM_DEFAULT = 42,
        REMOTE_CMD_CONF_SERIAL = 50,
        REMOTE_CMD_CONF_STROKES = 51,
        REMOTE_CMD_CONF_RPM_CHANNEL = 52,
        REMOTE_CMD_CONF_DATETIME = 53,
        REMOTE_CMD_CONF_ZIGBEE_CH = 54,
        REMOTE_CMD_CONF_ZIGBEE_TIME = 55,
        REMOTE_CMD_CONF_BLUETOOTH_PIN = 56,
        REMOTE_CMD_CONF_BLUETOOTH_NAME = 57,
        REMOTE_CMD_CONF_MODELTYPE = 58,
        REMOTE_CMD_CONF_BOARD_VERSION = 59,
        REMOTE_CMD_CONF_MODELTYPE2 = 60,
        REMOTE_CMD_INFO_SERIALNO = 70,
        REMOTE_CMD_INFO_MANUFACTURER = 71,
        REMOTE_CMD_INFO_PRODUCTNAME = 72,
        REMOTE_CMD_INFO_MODELNAME = 73,
        REMOTE_CMD_INFO_CALIBRATION = 74,
        REMOTE_CMD_INFO_BUILDDATE = 75,
        REMOTE_CMD_INFO_VERSION = 76,
        REMOTE_CMD_INFO_DATETIME = 77,
        REMOTE_CMD_INFO_ZIGBEEMAC = 78,
        REMOTE_CMD_INFO_TOTALTESTSAVAIL = 79,
        REMOTE_CMD_INFO_TOTALTESTSEVER = 80,
        REMOTE_CMD_INFO_GASBENCH_DEVINFO = 81,
        REMOTE_CMD_INFO_REGION_CODE = 82,
        REMOTE_CMD_INFO_VTS = 83,
        REMOTE_CMD_INFO_SMOKEMETER = 84,
        REMOTE_CMD_UPLOAD_FIRMWARE = 90,
        REMOTE_CMD_UPLOAD_TESTS = 91,
        REMOTE_CMD_LAUNCH_BOOTLOADER = 92,
        REMOTE_CMD_UPDATE_EMISSIONDB = 93,
        REMOTE_CMD_CHANGE_BAUDRATE = 94,
        REMOTE_CMD_MEMORY_FORMAT = 100,
        REMOTE_CMD_RPM_CALIBRATE = 110,
        REMOTE_CMD_RPM_SETCHANNEL = 111,
        REMOTE_CMD_RPM_BTOBD2 = 112,
        REMOTE_CMD_RPM_NOISELEVEL = 113,
        REMOTE_CMD_RPM_CYLINDERS = 114,
        REMOTE_CMD_RPM_STROKE = 115,
        REMOTE_CMD_RPM_FFTDATA = 116,
        REMOTE_CMD_RPM_INITDATA = 117,
        REMOTE_CMD_SET_CALIB_DATE = 120,
        REMOTE_CMD_SET_LOCK_UNIT = 121,
        REMOTE_CMD_SET_CALIB_EXPIRYPERIOD = 122,
        REMOTE_CMD_SET_HASZIGBEE = 123,
        REMOTE_CMD_SET_HASBLUETOOTH = 124,
        REMOTE_CMD_SET_SMOKE_FASTPASS = 125,
        REMOTE_CMD_SET_SMOKE_LIMITS = 126,
        REMOTE_CMD_SET_CALIB_WCFILTER = 127,
        REMOTE_CMD_SET_FUEL_TYPE = 128,
        REMOTE_CMD_SET_WEEKLYCHECK = 129,
        REMOTE_CMD_SET_SMOKECALIB = 130,
        REMOTE_CMD_UI_STATUS = 150,
        REMOTE_CMD_UI_SETENTRY = 151,
        REMOTE_CMD_SMOKEMETER_FW_VERSION = 170,
        REMOTE_CMD_SMOKEMETER_REQ_CALREAD = 180,
        REMOTE_CMD_SMOKEMETER_REQ_CALFLUSH = 181,
        REMOTE_CMD_GASBENCH_OFFSET_FORMULA = 182,
        REMOTE_CMD_GASBENCH_O2_VOLT_THRESHOLD = 183,
        REMOTE_CMD_SENSOR_TEMPERATURE = 200,
        REMOTE_CMD_WIFI_SETTING_GA = 201,
        REMOTE_CMD_WIFI_TCPIP_GA = 202,
        REMOTE_CMD_WIFI_RESTART_GA = 203,
        REMOTE_CMD_WIFI_DEFAULT_GA = 204,
        REMOTE_CMD_WIFI_SETTING_SM = 211,
        REMOTE_CMD_WIFI_TCPIP_SM = 212,
        REMOTE_CMD_WIFI_RESTART_SM = 213,
        REMOTE_CMD_WIFI_DEFAULT_SM = 214,
        REMOTE_CMD_LOCK_KEYPAD = 215,
        REMOTE_CMD_UNLOCK_KEYPAD = 216,
        REMOTE_CMD_CONF_TEMP_CHANNEL = 217,
        /// <summary>
        /// From here on the names are aliases of existing command numbers and add no new codes, so
        /// a switch over GasCommand can carry only one name per value.
        /// </summary>
        CMD_DATABASE_UPLOAD = REMOTE_CMD_UPDATE_EMISSIONDB,
        CMD_FIRMWARE_UPLOAD = REMOTE_CMD_UPLOAD_FIRMWARE,
        CMD_GETINFORECORD_VEHICLE_TESTSTATION = REMOTE_CMD_INFO_VTS,
        CMD_GET_DEV_MODEL_TYPE = REMOTE_CMD_CONF_MODELTYPE,
        CMD_GET_SMOKEMETER_MODEL_TYPE = REMOTE_CMD_CONF_MODELTYPE2,
        CMD_SMOKEMETER_SERIAL_ACCESS = REMOTE_CMD_SMOKEMETER_SERIALNO,
        GAS_BENCH_OFFSET_FORMULA = REMOTE_CMD_GASBENCH_OFFSET_FORMULA,
        GAS_BENCH_OTHER_SETTINGS = REMOTE_CMD_GASBENCH_O2_VOLT_THRESHOLD,
        GET_INFO = REMOTE_CMD_INFO_CALIBRATION,
        REQ_DEVICE_HW_VERSION = REMOTE_CMD_CONF_BOARD_VERSION,
        /// <summary>
        /// CMD_CONN_ID (253) and CMD_PING (254) sit near the top of the byte range, away from the
        /// numbered groups; 255 has no name.
        /// </summary>
        CMD_CONN_ID = 0xFD,
        CMD_PING = 0xFE,
    }

}
