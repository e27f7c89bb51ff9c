using System;
using System.Linq;

namespace AutoGasLib
{
    /// <summary>
    /// Command Code for Gas Analyzer.
    /// </summary>
    public enum MotGasCommand : int
    {
        /// <summary>
        /// UNDEFINED is 255; only 0 to 2 are real commands.
        /// </summary>
        SEND_STATUS = 0,
        SEND_TEST_DATA = 1,
        CLEAR_TEST_DATA = 2,
        UNDEFINED = 255
    };

    /// <summary>
    /// Bit Masking of Results.
    /// </summary>
    public enum MotResultCode : byte
    {
        /// <summary>
        /// Each member is one bit, so results for several stages can be combined in one byte; bits
        /// 0x20 and 0x40 have no member.
        /// </summary>
        OVERALL = 0x01,
        FASTIDLE1 = 0x02,
        REPEAT_FASTIDLE = 0x04,
        FASTIDLE2 = 0x08,
        IDLE_TEST = 0x10,
        TESTCOMPLETED = 0x80
    }

    /// <summary>
    /// Command Code for Diesel Smoke Sensor.
    /// </summary>
    public enum MotSmokeCommand : int
    {
        UNDEFINED       = 0xFF,
        /// <summary>
        /// Command codes are ASCII letters, e.g. 'Q' is 0x51.
        /// </summary>
        PRESENCE_CHECK  = 'Q',
        READ            = 'P',
        WRITE           = 'W',
        DISCONNECT      = 'D',
        STANDBY         = 'Z',
        /// <summary>
        /// SI_DP_DLE and SI_DP_ESCAPE share the value 0x10, so converting 0x10 to a name can give
        /// either member.
        /// </summary>
        SI_DP_DLE       = 0x10,
        SI_DP_STX       = 0x02,
        SI_DP_ETX       = 0x03,
        SI_DP_NAK       = 0x15,
        SI_DP_ESCAPE    = 0x10,
    }

    /// <summary>
    /// Data Code for Diesel Smoke Sensor Communication.
    /// </summary>
    public enum MotSmokeDataPacketType : byte
    {
        /// <summary>
        /// The same framing bytes as in MotSmokeCommand, held here as bytes; DLE and ESCAPE again
        /// share 0x10.
        /// </summary>
        SI_DP_DLE = 0x10,
        SI_DP_STX = 0x02,
        SI_DP_ETX = 0x03,
        SI_DP_NAK = 0x15,
        SI_DP_ESCAPE = 0x10,
    }

    /// <summary>
    /// Status Code for Diesel Smoke Sensor Operation.
    /// </summary>
    public enum MotSmokeStatus : int
    {
        /// <summary>
        /// Each member is one bit, so a status byte can carry several flags at once.
        /// </summary>
        RW_FAILURE = 0x40,
        INVALID_CMD = 0x20,
        INVALID_DATALEN = 0x10,
        INVALID_VEHICLE = 0x08,
        INVALID_TEST_EQUIP = 0x04,
        INVALID_CARD = 0x02,
        CARD_PRESENT = 0x01,
    }

    /// <summary>
    /// Event Type for Test Result from Diesel Smoke Sensor.
    /// </summary>
    public enum MotSmokeTestResultGlobal : byte
    {
        /// <summary>
        /// FAIL is 0, so a zeroed result reads as FAIL.
        /// </summary>
        FAIL = 0,
        PASS = 1,
        VOID = 2,
        ABORTED = 3
    }

    public enum MotSmokeVehDetailRecType : int
    {
        MOT_TESTNO = 0,
        VRM = 1,
        TESTID = 2,
        VIN = 3,
        MAKE = 4,
        MODEL = 5,
        ENGINESIZE = 6,
        /// <summary>
        /// UNDEFINED is 255; only 0 to 6 are real record types.
        /// </summary>
        UNDEFINED=255
    }

    public enum MotReturnCode : int
    {
        Success = 1,
        InvalidArgument = 2,
        CannotCreatePort = 3,
        CannotOpenPort = 4
    }

    public enum MotServerStatus : int
    {
        Idle = 1,
        Listening = 2,
        Stopped = 3
    }

    public enum MotStatusCode : byte
    {
        /// <summary>
        /// Each member except NONE is one bit, so errors and states can be combined in one byte.
        /// </summary>
        NONE = 0,
        ERROR = 0x01,
        LENGTH_ERR = 0x02,
        PARITY_ERR = 0x04,
        TIMEOUT_ERR = 0x08,
        CHECKSUM_ERR = 0x10,
        TESTDATA_AVAIL = 0x20,
        BUSY = 0x40,
        ABORT_REQ = 0x80
    }
}
