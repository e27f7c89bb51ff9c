using System.Management;
using System.Windows.Forms;


using System.Drawing.Imaging;

namespace AutoGasLib
{
    /// <summary>
    /// Model codes as reported by the device; any other value is left to callers.
    /// </summary>
    public enum DEV_MODELTYPE: byte
    {
        UNKNOWN = 0,
        FIVEGAS = 0x2F,
        FOURGAS = 0x1F,
        TYPE_UNDEF_0 = UNKNOWN
    }
    
    /// <summary>
    /// This enum describes the possible outcomes of an analyser action.
    /// Until the writing of data is event driven, one can not have an
    /// idea of the whereabouts pf some fo the events.
    /// </summary>
    public enum GAReturnCode
    {
        RC_ERROR,                
        RC_SUCCESS,              // like it says
        RC_BUSY,                 // device busy, this could mean the device if waiting for cmd response.
        RC_CAL_EXPIRED,          // callibration expired
        RC_CLOCK_FAILED,         // RTC failure
        RC_GASBENCH_FAILED,      
        RC_PRINTER_FAILED,    
        RC_BLUETOOTH_FAILED,        
        RC_ZIGBEE_FAILED,        
        RC_RPMBOARD_FAILED,      
        RC_LEDBOARD_FAILED,     
        RC_GASPUMP_LOW,         // gas too low
        RC_INVALID_TEST_NO,     
        RC_TEST_ABORTED,        // test cancelled
        RC_ACCESS_DENIED,       
        RC_LOGIN_FAILED,        // login on machine failed
        RC_CRC_ERROR,           // CRC Did not match
        RC_LEAKTEST_PASS,       // leak test pass
        RC_LEAKTEST_FAIL,       // leak test fail
        RC_LEAKTEST_ABORT,      // abort leak
        RC_HCTEST_PASS,         // hc test pass
        RC_HCTEST_FAIL,         // hc test fail
        RC_HCTEST_ABORT,        // abort hc
        RC_GASBENCH_NOT_STARTED, // gasbnech not started
        RC_GASBENCH_SUCCESS,     // gasbench succss
        RC_GASBENCH_BUSY,        
        RC_GASBENCH_TIMEOUT,    
        RC_GASBENCH_WARMINGUP,  
        RC_LOGIN_PASS,          // login passed
        RC_LOGIN_FAIL,          // login failed
        RC_LOGIN_EXPIRED,       // login expired
        RC_OUT_OF_SPACE,        // out of space in file system
        RC_FILE_SYSTEM_ERROR,   // filesystem error, just like it says
        RC_RPM_OUT_OF_RANGE,    //rpm out of range.
        RC_RUN_CAT_TEST,        
        RC_RUN_NONCAT_TEST,     
        RC_METER_LOCKED,        // 36,
        RC_O2SENSOR_FAIL,       // O2 Sensor failed
        RC_NOXSENSOR_FAIL,       // NOx Sensor failed
        RC_LIMIT_REC_NOT_FOUND,  // Limit record not found
        RC_VDB_DB_NOT_FOUND,      // 40 Vehicle database file missing
        RC_VDB_CORRUPTED,         // 41 DB CRC check sum failed
        RC_VDB_READ_ERR,          // 42 Read error from the bank
        RC_VDB_DB_LOCKED,         // 43 Fingerprint key failed,
        RC_RUN_SMOKE_TEST,         // 44
        rcAckCommandAccepted = RC_SUCCESS,
        rcPartialCommandAccepted = RC_BUSY,
        rcAckAccessGranted = RC_LOGIN_PASS

    }
    public enum GASPOWERMODE: byte
    {
        Ac = 0x00,
        Battery = (byte)0x01,
        Unknown = (byte)0xff,
    }

    public enum GASBENCHGASTYPE
    {
        GASTYPE_CO = 0,
        GASTYPE_CO2 = 1,
        GASTYPE_O2 = 2,
        GASTYPE_HC = 3,
        GASTYPE_NOX = 4,
        GASTYPE_TOTAL = 5
    }

    /// <summary>
    /// Distinct bit values, so modes can be combined as flags.
    /// </summary>
    public enum APPMODE
    {
        INTERNAL = 0x01,   // used for development
        RELEASED = 0x02,   // used for release build
        DEBUGMODE = 0x04   // used for debugging
    }

    public enum APPTYPE
    {
        PC_SOFTWARE = 1,                // PC software version
        CALIBRATOR = 2,                 // Software used for calibration
        AUTOTEST_INTERNAL = 3            // software to test run
    }

    public enum APP_BUILD_PROCEDURE
    {
        BUILD_AU = 0,
        BUILD_UK = 1
    }

    public enum AutoGasAppType
    {
        GasAnalyser = 1,
        Calibrator = 2,
        FirmwareUpdator = 3,
        DatabaseUpdator = 4,
        LicenserCodeGen = 5,
        RpmTestApp = 6
    }

    public enum Channels
    {
        UNKNOWN = 0,
        RS232 = 1,
        ZIGBEE = 2,
        BLUETOOTH = 3,
        SIMULATOR = 4,
        WIFI = 5,
        CHANNEL_IDLE = UNKNOWN, CHANNEL_RS232 = RS232, CHANNEL_ZIGBEE = ZIGBEE,
        CHANNEL_BLUETOOTH = BLUETOOTH, CHANNEL_SIM = SIMULATOR, CHANNEL_WIFI = WIFI,
        SERIAL_RAW = RS232,
        CANBUS_USB_DONGLE = 6,
        Obd2 = 7,
        chWiFi = WIFI, chRS232 = RS232, COM = RS232
    }

    public enum FIRMWARE_SEL_MODE
    {
        ForceNoLED = 0,
        ForceLED = 1,
        ByRegion = 2
    }

    public enum GALoginState
    {
        NotLoggedIn = 0,
        LoginOK = 1,
        LoginFailed = 2,
        ConnectionError = 3,
        loggedIn = LoginOK, loggedFailed = LoginFailed, connectionLost = ConnectionError
    }
}
