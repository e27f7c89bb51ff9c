/*
 * Models the data exchanged with a gas and smoke meter and the records built from it. GasStatus
 * and GasError wrap raw 32-bit flag words and expose each bit as a property; GasError also turns
 * set bits into readable messages, and which ones it lists depends on the build region in Config.
 * UIMsg and UIResp unpack length-prefixed fields from a received buffer and advance a shared
 * index, so several fields can be read one after another. RemoteUiNumeric decodes a UIResp payload
 * into numeric input limits. GasCalibCert.Calculate sets a pass or fail result from stored
 * readings, and RpmFreqData pairs Update with HasNewData through two sequence counters.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Management;
using System.Collections.Generic;

namespace AutoGasLib
{
    public class AutoGasMeter
    {
        /// <summary>
        /// These are .NET custom numeric format strings: each 0 after the point fixes one decimal
        /// digit, so "0.00" turns 5.126 into "5.13" and "0" rounds to a whole number.
        /// </summary>
        public const string FORMAT_CO2 = "0.00";        // 00.00 %
        public const string FORMAT_CO = "0.000";        // 0.000 %
        public const string FORMAT_CO_PPM = "0";        // 0 PPM
        public const string FORMAT_O2 = "0.00";         // 00.00 %
        public const string FORMAT_HC = "0";            // 000 PPM
        public const string FORMAT_RPM = "0";           // 0 (RPM), No decimal points
        public const string FORMAT_PEF = "0.000";       // 000
        public const string FORMAT_LAMBDA = "0.000";    // 0.000
        public const string FORMAT_AFR = "0.000";       // 0.000
        public const string FORMAT_NOX = "0";           // 000 PPM
        public const string FORMAT_OIL = "0";           // 000 C
        public const string FORMAT_OPACITY = "0.0";     // 000.0 %
        public const string FORMAT_ABSORPTION = "0.00"; // 0.00 %
        public const string FORMAT_ATQ = "0.0";         // 0.0
    }

    public class Co : GasReading
    {
        public virtual double getValue()
        {
            return (0);
        }

        public virtual void setValue(double newValue)
        {
        }

        public virtual string getUnit()
        {
            return ("");
        }
        public virtual string getTitle()
        {
            return ("");
        }
    }

    //----------------------------------------------------------------------------
    // Gas Bench Device Info.
    //----------------------------------------------------------------------------
    public class GasBenchDeviceInfo
    {
        public string SerialNo;
        public string VersionNo;
        public string BuildDate;
        /// <summary>
        /// The strings start empty rather than null, so callers can concatenate or compare them
        /// before any device data arrives.
        /// </summary>
        public GasBenchDeviceInfo()
        {
            SerialNo = "";
            VersionNo = "";
            BuildDate = "";
        }
    }

    // Autogas Device Information
    public class GADeviceInfo
    {
        public string serialNo;
        public string manufacturer;
        public string productName;
        public string modelName;
        public string calibDate;
        public DateTime calibDueDate;
        public string buildDate;
        public float versionNo;
        public DateTime currDateTime;
        public DEV_MODELTYPE modelType;
        public REGION_CODE regionCode;

        public GADeviceInfo()
        {
            serialNo = "";
            manufacturer = "";
            productName = "";
            calibDate = "";
            // new DateTime() is DateTime.MinValue, so an unset due date sorts before any real
            // date.
            calibDueDate = new DateTime();
            buildDate = "";
            versionNo = 0;
            currDateTime = new DateTime();
            // UNKNOWN and REGION_UNDEFINED mark a record that no device has filled in yet.
            modelType = DEV_MODELTYPE.UNKNOWN;
            regionCode = REGION_CODE.REGION_UNDEFINED;
        }
    }

    //------------------------------------------------------------------
    // Current gas status.
    //------------------------------------------------------------------
    public class GasStatus
    {
        /// <summary>
        /// Raw status word as received; every boolean property below reads one GasStatusCode bit of
        /// it, and only SmokeMeterConnected writes back into it.
        /// </summary>
        private UInt32 mCode;
        public int SequenceNo;
        public string InstructionString;
        public string Countdown;
        public byte instructionId;
        public bool ResultShown;

        public GasStatus()
        {
            mCode = 0;
        }

        /// <summary>
        /// Returns true only when every bit of the flag is set. For example, with mCode 0b0110 and
        /// a flag of 0b0010 the AND gives 0b0010, so the result is true; a flag of 0 always gives
        /// true.
        /// </summary>
        private bool HasStatus(GasStatusCode flag)
        {
            UInt32 uFlag = (UInt32)flag;

            if ((mCode & uFlag) == uFlag)
                return (true);
            return (false);
        }

        /// <summary>
        /// The setter replaces the whole word, so it overwrites any change made earlier through the
        /// SmokeMeterConnected setter.
        /// </summary>
        public UInt32 Value
        {
            get { return (mCode); }
            set { mCode = value; }
        }
        public bool PumpStarted
        {
            get { return (HasStatus(GasStatusCode.PUMP)); }
        }

        public bool WarmingUp
        {
            get { return (HasStatus(GasStatusCode.WARMUP)); }
        }

        public bool Zeroing
        {
            get { return (HasStatus(GasStatusCode.ZEROTEST)); }
        }

        public bool LeakTest
        {
            get { return (HasStatus(GasStatusCode.LEAKTEST)); }
        }

        public bool HCTest
        {
            get { return (HasStatus(GasStatusCode.HCTEST)); }
        }

        public bool TestRunning
        {
            get { return (HasStatus(GasStatusCode.TEST_RUNNING)); }
        }

        public bool TestComplete
        {
            get { return (HasStatus(GasStatusCode.TEST_COMPLETE)); }
        }

        public bool TestPassed
        {
            get { return (HasStatus(GasStatusCode.TEST_PASSED)); }
        }

        public bool Printing
        {
            get { return (HasStatus(GasStatusCode.PRINTING)); }
        }

        public bool BtConnecting
        {
            get { return (HasStatus(GasStatusCode.BTCONNECTING)); }
        }

        /// <summary>
        /// A set POWERMODE bit means mains power, and a clear bit means battery, so a freshly
        /// constructed status with mCode 0 reports Battery.
        /// </summary>
        public GASPOWERMODE PowerMode
        {
            get
            {
                if (HasStatus(GasStatusCode.POWERMODE))
                    return (GASPOWERMODE.Ac);
                else
                    return (GASPOWERMODE.Battery);
            }
        }

        public bool BootloaderStarted
        {
            get { return (HasStatus(GasStatusCode.BOOTLOADER)); }
        }

        /// <summary>
        /// This is the only writable flag. The setter ORs the bit in or clears it with AND NOT, and
        /// leaves all other status bits as they were.
        /// </summary>
        public bool SmokeMeterConnected
        {
            get { return (HasStatus(GasStatusCode.SMOKEMETER_CONNECTED)); }
            set
            {
                if (value)
                    mCode |= (UInt32)GasStatusCode.SMOKEMETER_CONNECTED;
                else
                    mCode &= ~(UInt32)GasStatusCode.SMOKEMETER_CONNECTED;
            }
        }
        

        public bool WeeklyCheck
        {
            get { return (HasStatus(GasStatusCode.WEEKLYCHECK)); }
        }

        public bool RpmCalibration
        {
            get { return (HasStatus(GasStatusCode.RPM_CALIB)); }
        }

        public bool Obd2Connected
        {
            get { return (HasStatus(GasStatusCode.OBD2_CONNECTED)); }
        }

        public bool ZeroSmoke
        {
            get { return (HasStatus(GasStatusCode.ZEROSMOKE)); }
        }

        public bool SmokeMeterEnabled
        {
            get { return (HasStatus(GasStatusCode.SMOKE_ENABLED)); }
        }

        public bool SmokeTrackPeak
        {
            get { return (HasStatus(GasStatusCode.SMOKE_TRACKPEAK)); }
        }

        public bool HeaterOn
        {
            get { return (HasStatus(GasStatusCode.HEATERON)); }
        }
    }

    //------------------------------------------------------------------
    // Autogas info, error.
    //------------------------------------------------------------------
    public class GasError
    {
        /// <summary>
        /// Raw 32-bit error word. It is public as well as reachable through Value, so either path
        /// changes the same flags.
        /// </summary>
        public UInt32 mCode;

        public GasError()
        {
            mCode = 0;
        }

        private bool HasError(GasErrorCode flag)
        {
            UInt32 uFlag = (UInt32)flag;

            if ((mCode & uFlag) == uFlag)
                return (true);
            return (false);
        }

        public UInt32 Value
        {
            get { return (mCode); }
            set { mCode = value; }
        }

        /// <summary>
        /// Walks all 32 bit positions from lowest to highest, so the messages come out in bit
        /// order. Each set bit is mapped to its text through GetDescription.
        /// </summary>
        public string[] ToArray()
        {
            // Create a generic list of errors.
            List<String> list = new List<String>();

            for (int i = 0; i < 32; i++)
            {
                // Shifting an unsigned 1 gives exactly one bit per pass, for example i = 3 gives
                // 8, and it stays positive at i = 31. The cast to the enum works even for bits
                // with no named member.
                GasErrorCode errCode = (GasErrorCode)((UInt32)1 << i);

                switch (errCode)
                {
                    // Inside the for loop, continue moves on to the next bit, so LEDBOARD and
                    // PRINTER are never listed even when they are set.
                    case GasErrorCode.LEDBOARD:
                    case GasErrorCode.PRINTER:
                        continue;
                }

                if (HasError(errCode))
                {
                    // UK builds leave out the no-paper message; every other set bit is listed the
                    // same way in both builds.
                    if (Config.IsBuildUK())
                    {
                        if (errCode != GasErrorCode.NO_PAPER)
                        {
                            list.Add(GetDescription(errCode));
                        }
                    }
                    else
                    {
                        list.Add(GetDescription(errCode));
                    }
                }
            }

            return (list.ToArray());
        }

        /// <summary>
        /// Expects a single flag. A combined or unlisted value falls to default and gives an empty
        /// string with no prefix; otherwise the text is prefixed, for example LEAKTEST gives
        /// "Meter: Leak Test Failed.".
        /// </summary>
        public static string GetDescription(GasErrorCode errFlag)
        {
            string strErrDesc = "";
            string strName = "Meter: ";
            switch (errFlag)
            {
                case GasErrorCode.GASBENCH:
                    strErrDesc = "Gas bench board failed.";
                    break;
                case GasErrorCode.CALEXPIRED:
                    strErrDesc = "Calibration Expired! Measurements may be inaccurate.";
                    break;
                case GasErrorCode.GASEEPROM:
                    strErrDesc = "EEPROM memory on Gas bench board has failed.";
                    break;
                case GasErrorCode.GASCHANNEL:
                    strErrDesc = "Gas bench channel has failed.";
                    break;
                case GasErrorCode.LEAKTEST:
                    strErrDesc = "Leak Test Failed.";
                    break;
                case GasErrorCode.HCTEST:
                    strErrDesc = "HC Test Failed.";
                    break;
                case GasErrorCode.ZEROTEST:
                    strErrDesc = "Zero Test Failed.";
                    break;
                case GasErrorCode.LOCKED:
                    strErrDesc = "Gas meter is locked";
                    break;
                case GasErrorCode.NOXSENSOR:
                    strErrDesc = "NOx sensor has failed";
                    break;
                case GasErrorCode.O2SENSOR:
                    strErrDesc = "O2 sensor has failed.";
                    break;
                case GasErrorCode.RPMBOARD:
                    strErrDesc = "RPM board has failed";
                    break;
                case GasErrorCode.LEDBOARD:
                    strErrDesc = "LED board has failed";
                    break;
                case GasErrorCode.RTCFAIL:
                    strErrDesc = "RTC clock on the device has failed.";
                    break;
                case GasErrorCode.WEEKLYCHECK:
                    strErrDesc = "Smoke meter weekly check has failed.";
                    break;
                case GasErrorCode.NO_PAPER:
                    strErrDesc = "No thermal paper found.";
                    break;
                case GasErrorCode.PRINTER:
                    strErrDesc = "Printer has failed";
                    break;
                case GasErrorCode.DATAFLASH:
                    strErrDesc = "Data flash memory is faulty.";
                    break;
                case GasErrorCode.ZIGBEE:
                    strErrDesc = "Zigbee chip is faulty.";
                    break;
                case GasErrorCode.BLUETOOTH:
                    strErrDesc = "Bluetooth chip is faulty.";
                    break;
                default:
                    strErrDesc = "";
                    break;
            }

            // The prefix is added only to a real description, so an unknown flag still returns
            // exactly "".
            if (strErrDesc.Length > 0)
                strErrDesc = strName + strErrDesc;
            return (strErrDesc);
        }

        public bool RTC_Err
        {
            get { return (HasError(GasErrorCode.RTCFAIL)); }
        }

        public bool Calib_Expired
        {
            get { return (HasError(GasErrorCode.CALEXPIRED)); }
        }

        public bool Meter_Locked
        {
            get { return (HasError(GasErrorCode.LOCKED)); }
        }

        public bool GasBench_Err
        {
            get { return (HasError(GasErrorCode.GASBENCH)); }
        }

        public bool LeakTest_Err
        {
            get { return (HasError(GasErrorCode.LEAKTEST)); }
        }

        public bool HCTest_Err
        {
            get { return (HasError(GasErrorCode.HCTEST)); }
        }

        public bool ZeroTest_Err
        {
            get { return (HasError(GasErrorCode.ZEROTEST)); }
        }

        public bool O2Sensor_Err
        {
            get { return (HasError(GasErrorCode.O2SENSOR)); }
        }

        public bool NoxSensor_Err
        {
            get { return (HasError(GasErrorCode.NOXSENSOR)); }
        }

        public bool RPMBoard_Err
        {
            get { return (HasError(GasErrorCode.RPMBOARD)); }
        }

        public bool LEDBoard_Err
        {
            get { return (HasError(GasErrorCode.LEDBOARD)); }
        }

        public bool Printer_Err
        {
            get { return (HasError(GasErrorCode.PRINTER)); }
        }

        public bool GasEeprom_Err
        {
            get { return (HasError(GasErrorCode.GASEEPROM)); }
        }

        public bool GasChannel_Err
        {
            get { return (HasError(GasErrorCode.GASCHANNEL)); }
        }

        public bool WeeklyCheck_Err
        {
            get { return (HasError(GasErrorCode.WEEKLYCHECK)); }
        }

        public bool NoPaper_Err
        {
            get { return (HasError(GasErrorCode.NO_PAPER)); }
        }

        public bool Dataflash_Err
        {
            get { return (HasError(GasErrorCode.DATAFLASH)); }
        }

        public bool Zigbee_Err
        {
            get { return (HasError(GasErrorCode.ZIGBEE)); }
        }

        public bool Bluetooth_Err
        {
            get { return (HasError(GasErrorCode.BLUETOOTH)); }
        }
    }

    //------------------------------------------------------------------
    // Remote UI Message.
    //------------------------------------------------------------------
    public class UIMsg
    {
        // This define the maximum message that the device
        // can receive. The existing structure in the device:
        // - Message string - 50 bytes
        // - Message_1      - 50 bytes
        // - Message_2      - 50 bytes
        // - Message_3      - 50 bytes, but failover at 30 bytes.
        // ---------------
        // total: 60 bytes
        // ---------------

        private const int REMOTE_UI_MSG_SIZE = 60;
        /// <summary>
        /// Holds the text exactly as decoded by Parse, including any leading '@' code and
        /// underscores. Stripped gives the display form.
        /// </summary>
        public string val;
        public UIMsg()
        {
            val = "";
        }

        public string Value
        {
            get { return (val); }
        }

        public string Stripped
        {
            get { return (StripText(val)); }
        }

        public static string StripText(string val)
        {
            if (val == null)
                return ("");
            else if (val.Length < 1)
                return (val);

            if (val[0] == '@')
            {
                int nCCode = 0;

                nCCode = val.IndexOf(';');
                // Because position 0 holds '@', any ';' found is at 1 or later. At 1 the kept text
                // is empty, and with no ';' everything after the '@' is kept.
                if (nCCode > 0)
                    val = val.Substring(1, nCCode - 1);
                else
                    val = val.Substring(1);
            }

            if (val.IndexOf('_') >= 0)
                val = val.Replace('_', ' ');
            return (val);
        }

        /// <summary>
        /// The field is a one-byte length (0 to 255) followed by that many bytes of Windows-1252
        /// text. The index is advanced past both, so the next Parse call starts at the following
        /// field. For example, index 5 holding 3 then "ABC" sets val to "ABC" and leaves index at
        /// 9.
        /// </summary>
        public void Parse(byte[] buffer, ref int index, int length)
        {
            int size = (int)buffer[index++];
            string data = System.Text.Encoding.GetEncoding(1252).GetString(buffer, index, size);
            index += size;
            this.val = data;
        }
    }

    //------------------------------------------------------------------
    // Event from remote UI.
    //------------------------------------------------------------------
    public class UIResp
    {
        // This define the maximum message that the device
        // can accept:
        // - OptionsList - 64 bytes
        // - NumericSetting - 16 bytes (4 float) 
        // --------------------------
        // total: 70 byte,
        // --------------------------
        private const int REMOTE_UI_RESP_SIZE = 70;

        /// <summary>
        /// Raw payload bytes. Text, OptionsList and RemoteUiNumeric read it through ToString or
        /// Binary, so it never holds null after construction or Parse.
        /// </summary>
        private byte[] val;

        public UIResp()
        {
            val = new byte[0];
        }

        //
        // This is the UI event coming from the device to the
        // application, so that we can respond accordingly.
        //
        public void Parse(byte[] buffer, ref int index, int length)
        {
            // Same framing as UIMsg.Parse, but the bytes are copied into a new array of the
            // prefixed size instead of being decoded. The shared index then moves past the field.
            int size = (int)buffer[index++];
            this.val = new byte[size];
            Array.Copy(buffer, index, this.val, 0, size);
            index += size;
        }

        public string[] OptionsList
        {
            get
            {
                string[] strArr = Text.Split('|');
                string[] dataList = new string[strArr.Length];
                for (int i = 0; i < strArr.Length; i++)
                {
                    string tok = strArr[i];
                    dataList[i] = UIMsg.StripText(tok);
                }
                return (dataList);
            }
        }

        public string Text
        {
            get { return (this.ToString()); }
            set
            {
                // The setter stores the Windows-1252 bytes of the text, so Text read back returns
                // the same characters for text within that code page.
                byte[] finalArr = System.Text.Encoding.GetEncoding(1252).GetBytes(value);

                this.val = finalArr;
            }
        }

        public byte[] Binary
        {
            // Returns the same array the object holds, not a copy, so changes made by the caller
            // also change this response.
            get { return (this.val); }
            set { this.val = value; }
        }

        public int Length
        {
            get
            {
                // Null is reported as length 0, because the Binary setter can store null.
                if (val == null)
                    return (0);
                else
                    return (val.Length);
            }
        }

        /// <summary>
        /// Decodes the whole payload with the same code page used by Text and UIMsg.Parse.
        /// </summary>
        public override string ToString()
        {
            return (System.Text.Encoding.GetEncoding(1252).GetString(val));
        }
    }

    //
    // AUTOGAS_REMOTEUI_NUMERIC
    //
    public class RemoteUiNumeric
    {
        public UIStyle style;
        public float initialVal;
        public float minValue;
        public float maxValue;
        public float incrementSize;
        public int decimalPoints;

        //
        // This can be used by both INPUT_INT and INPUT_FLOAT.
        //   For INPUT_INT: data(int), data(int), data(int), data(int)
        //   For INPUT_FLOAT: data(float), data(float), data(float), data(float), data(byte).
        //
        public RemoteUiNumeric(UIStyle style, UIResp resp)
        {
            // These defaults, a range of 0 to 100 in steps of 1 starting at 0, remain in force
            // when the response is too short to decode.
            this.style = style;
            this.initialVal = 0;
            this.minValue = 0;
            this.maxValue = 100;
            this.incrementSize = 1;

            // Sixteen bytes is the minimum for four 4-byte values. A shorter payload skips
            // decoding entirely rather than reading part of it.
            if (resp.Length >= 16)
            {
                // BinaryReader reads little-endian values, so the device must send its four
                // numbers in that byte order.
                MemoryStream strm = new MemoryStream(resp.Binary);
                BinaryReader br = new BinaryReader(strm);

                // The wire order is initial, increment, minimum, maximum, which differs from the
                // field declaration order. Integers are converted to float so both styles fill the
                // same fields.
                if (this.style == UIStyle.InputNumInt)
                {
                    this.initialVal = (float)br.ReadInt32();
                    this.incrementSize = (float)br.ReadInt32();
                    this.minValue = (float)br.ReadInt32();
                    this.maxValue = (float)br.ReadInt32();
                }
                else
                {
                    this.initialVal = br.ReadSingle();
                    this.incrementSize = br.ReadSingle();
                    this.minValue = br.ReadSingle();
                    this.maxValue = br.ReadSingle();
                    // A fifth byte for the decimal count is optional. Without it, decimalPoints
                    // keeps its default of 0, and it is never set for the integer style.
                    if (strm.Position < strm.Length)
                        this.decimalPoints = (int)br.ReadByte();
                }
                // The stream and reader are closed only on the decoding path; the short-payload
                // path creates neither.
                strm.Close();
                br.Close();
            }
        }
    }

    //
    // Install types.
    //
    public class SensorInstallType
    {
        public DateTime InstallDate;
        public int NoOfInstallations;

        public SensorInstallType()
        {
            InstallDate = new DateTime();
            NoOfInstallations = 0;
        }
    }

    // Temperature Calibration Info obtain during Calibration.
    public class TempCalibInfo
    {
        public DateTime calDate;
        public SensorTempCalibPoint calPoint1;
        public SensorTempCalibPoint calPoint2;

        public TempCalibInfo()                // Constructor
        {
            calDate = new DateTime();
            calPoint1 = new SensorTempCalibPoint();
            calPoint2 = new SensorTempCalibPoint();
        }
    }

    // Ambient condition obtain during Calibration.
    public class AmbientCondition
    {
        /// <summary>
        /// Sentinel for a value that was never measured. Exact float comparison works because the
        /// fields hold the constant itself until a reading is assigned.
        /// </summary>
        public const float UNDEFINED = -1000;

        public float temperature;
        public float pressure;
        public float humidity;

        public AmbientCondition()              // Constructor
        {
            temperature = UNDEFINED;
            pressure = UNDEFINED;
            humidity = UNDEFINED;
        }

        //Check the validation of the environment  conditions.
        public Boolean IsValid
        {
            get
            {
                // True when at least one of the three values is set, so a certificate with only a
                // temperature of 20 counts as valid while ValidPressure still returns false.
                if (temperature != UNDEFINED || pressure != UNDEFINED || humidity != UNDEFINED)
                    return true;
                return false;
            }
        }

        public Boolean ValidHumidity
        {
            get
            {
                return (checkValidity(humidity));
            }
        }

        public Boolean ValidPressure
        {
            get
            {
                return (checkValidity(pressure));
            }
        }

        public Boolean ValidTemperature
        {
            get
            {
                return (checkValidity(temperature));
            }
        }
        /// <summary>
        /// Shared test for the three per-field properties: any value other than the sentinel,
        /// including 0, counts as valid.
        /// </summary>
        Boolean checkValidity(float data)
        {
            if (data == UNDEFINED)
                return false;
            else return true;
        }
    }

    //------------------------------------------------------------------
    // Autogas Calibration Certificate.
    //------------------------------------------------------------------
    public class GasCalibCert
    {
        public DEV_MODELTYPE model;                  // device model.
        public DateTime calDate;                    // Calibration Data.
        public DateTime expiry;                     // Expiry Data.
        public GTGasData refData;                   // Data obtained from the calibration cylinder (not the cylinder data).
        public GTGasData beforeCalib;               // Calibration data before calibration.
        public GTGasData afterCalib;                // Calibration data after calibration.
        public GasBenchDeviceInfo gasBenchBoard;    // Gas Bench board records.         
        public GADeviceInfo deviceInfo;             // Mainboard records               
        public SensorInstallType o2SensorInstallDate;     // O2 Sensors install dates
        public SensorInstallType noxSensorInstallDate;    // Nox sensors install dates.
        /// <summary>
        /// The result is Unknown until Calculate is called.
        /// </summary>
        public GasCalibResult result;               // 1 = pass, 2 = failed, 3 - unknown result.
        public TempCalibInfo tempCalib;             // Temperature Calibration Data.
        public AmbientCondition ambient;            // Environment conditions.   
        public Boolean isLoaded;                    // true = it was loaded from local file, false = it's from device.

        public GasCalibCert()                 // Constructor
        {
            model = DEV_MODELTYPE.UNKNOWN;
            calDate = new DateTime();
            expiry = new DateTime();
            refData = new GTGasData();
            beforeCalib = new GTGasData();
            afterCalib = new GTGasData();
            gasBenchBoard = new GasBenchDeviceInfo();
            deviceInfo = new GADeviceInfo();
            o2SensorInstallDate = new SensorInstallType();
            noxSensorInstallDate = new SensorInstallType();
            result = GasCalibResult.Unknown;
            tempCalib = new TempCalibInfo();
            ambient = new AmbientCondition();
            isLoaded = false;
        }

        // Calculate whether the result is failed or pass.
        public void Calculate()
        {
            // Each gas must be within 3 percent of the reference, relative to the reference value.
            // For example, with a CO reference of 2.0, a reading of 2.05 gives 0.025 and passes,
            // and a reading of 2.1 gives 0.05 and fails.
            float errorMargin = 0.03f;      // The error margin at 3%
            Boolean bCo = checkGasPass(afterCalib.Co, refData.Co, errorMargin);
            Boolean bCo2 = checkGasPass(afterCalib.Co2, refData.Co2, errorMargin);
            Boolean bHc = checkGasPass(afterCalib.Hc, refData.Hc, errorMargin);

            // NOx is only checked for the FIVEGAS model; every other model passes on CO, CO2 and
            // HC alone.
            if (model == DEV_MODELTYPE.FIVEGAS)
            {
                Boolean bNox = checkGasPass(afterCalib.Nox, refData.Nox, errorMargin);
                if (bCo && bCo2 && bHc && bNox)
                    this.result = GasCalibResult.Pass;
                else
                    this.result = GasCalibResult.Failed;
            }
            else
            {
                if (bCo && bCo2 && bHc)
                    this.result = GasCalibResult.Pass;
                else
                    this.result = GasCalibResult.Failed;
            }
        }

        // Comparison made : (currentReading/reference) - 1.0 >= margin, abs() and check the result later.
        // If equals, return false, otherwise true.
        private Boolean checkGasPass(float gasReading, float reference, float errorMargin)
        {
            Boolean result;
            // The absolute difference is divided by the reference, so the test is symmetric above
            // and below it. A reference of 0 with a nonzero reading gives infinity and fails, and
            // 0 against 0 gives NaN, which compares false and so passes.
            if ((float)Math.Abs(gasReading - reference) / reference >= errorMargin)
                result = false;
            else
                result = true;

            return result;
        }
    }


    //
    // Smoke Calibration Certificate
    //
    public class SmokeCalibCertPoint
    {
        public float referenceOpacity;
        public float measuredOpacity;
        public float correctedOpacity;

        public SmokeCalibCertPoint()
        {
            this.referenceOpacity = 0;
            this.measuredOpacity = 0;
            this.correctedOpacity = 0;
        }

        public SmokeCalibCertPoint(float refPoint, float measPoint, float correctedPoint)
        {
            this.referenceOpacity = refPoint;
            this.measuredOpacity = measPoint;
            this.correctedOpacity = correctedPoint;
        }

        /// <summary>
        /// Reads three floats in the same order Write emits them, so one point written and read
        /// back gives the same values.
        /// </summary>
        public SmokeCalibCertPoint(BinaryReader binReader)
        {
            this.referenceOpacity = binReader.ReadSingle();
            this.measuredOpacity = binReader.ReadSingle();
            this.correctedOpacity = binReader.ReadSingle();
        }

        /// <summary>
        /// Always returns true. Any write failure comes from the BinaryWriter itself.
        /// </summary>
        public bool Write(BinaryWriter binWriter)
        {
            binWriter.Write(this.referenceOpacity);
            binWriter.Write(this.measuredOpacity);
            binWriter.Write(this.correctedOpacity);
            return (true);
        }
    }

    public class SmokeCalibCert
    {
        public string deviceName;                   // device model name..
        public string model;                        // device model.
        public string version;                      // #.## format, firmware version from smoke meter 
        public DateTime calDate;                   // Calibratoin Data.
        public DateTime expiry;                    // Expiry Data.
        public GADeviceInfo deviceInfo;             // Mainboard records               
        public GasCalibResult result;               // 1 = pass, 2 = failed, 3 - unknown result.
        public string serialNo;

        // The following data gets updated for each type of test alone.
        public string benchSerialNo;

        public byte windowFactor;
        public byte ambientTemperature;
        public byte gasTemperature;
        public byte tubeTemperature;
        public byte detectorTemperature;
        public UInt16 meterStatus;
        public UInt16 ledOffIntensity;
        public UInt16 ledOnIntensity;

        public AmbientCondition ambient;            // Environment conditions.
        /// <summary>
        /// Starts empty. The constructor only creates the list; filling it is left to whoever loads
        /// the certificate.
        /// </summary>
        public List<SmokeCalibCertPoint> points;    // Data points obtained from the calibration.

        public Boolean isLoaded;                    // true = it was loaded from local file, false = it's from device.

        public SmokeCalibCert()                     // Constructor
        {
            deviceName = "";
            model = "";
            version = "";
            calDate = new DateTime();
            expiry = new DateTime();
            deviceInfo = new GADeviceInfo();
            result = GasCalibResult.Unknown;
            serialNo = "";
            benchSerialNo = "";

            windowFactor = (byte)0;
            ambientTemperature = (byte)0;
            gasTemperature = (byte)0;
            tubeTemperature = (byte)0;
            detectorTemperature = (byte)0;
            meterStatus = (UInt16)0;
            ledOffIntensity = (UInt16)0;
            ledOnIntensity = (UInt16)0;

            ambient = new AmbientCondition();
            points = new List<SmokeCalibCertPoint>();
            isLoaded = false;
        }
    }

    //------------------------------------------------------------------
    // Sensor Temperature Calibration.
    //------------------------------------------------------------------
    public class SensorTempCalibPoint
    {
        public float adc;       // mV.
        public float temp;      // celcius.

        public SensorTempCalibPoint()           // Constructor
        {
            adc = 0;
            temp = 0;
        }
    };

    //
    // Main class object to store the obtained information.
    //
    public class SensorTempCalib
    {
        public SensorTempCalibPoint point1;       // For lower temperature.
        public SensorTempCalibPoint point2;       // For upper temperature.
        public SensorTempCalibPoint current;      // For the "current" reading.

        public SensorTempCalib()                  // Constructor
        {
            point1 = new SensorTempCalibPoint();
            point2 = new SensorTempCalibPoint();
            current = new SensorTempCalibPoint();
        }
    };

    //------------------------------------------------------------------
    // RPM Test.
    //------------------------------------------------------------------
    public class RpmFreqPoint
    {
        public float magnitude; // Peak level for this subband
        public float frequency; // Frequency (centre) of this subband
        public RpmFreqPoint()                 // Constructor
        {
            magnitude = 0;
            frequency = 0;
        }

        /// <summary>
        /// The cylinder count is the numeric value of the enum. For example, a 50 Hz peak on a
        /// 4-cylinder engine gives 120 × 50 / 4 = 1500 RPM.
        /// </summary>
        public float CalcRPM(GTEngineType cylinders)
        {
            int nCylinders = (byte)cylinders;
            return (120f * frequency / nCylinders);
        }
    }

    public class RpmFreqData
    {
        /// <summary>
        /// seqWrite counts Update calls, and seqRead records the last count HasNewData reported.
        /// When they differ, unseen data is waiting.
        /// </summary>
        private int seqRead;
        private int seqWrite;

        public GTRpmType channel;               // Channel for this data.
        public GTEngineType cylinders;          // No of cylinders for this data.
        public GTEngineStroke stroke;           // Engine stroke this engine.
        public byte noiseLevel;                 // noise level.
        public int initSampleCount;             // No of samples to expect - Initialization data.
        public float samplingFreq;              // Sampling frequency
        public float currentRpm;                // RPM calculated.
        public List<RpmFreqPoint> initFreq;     // Initial RPM frequency.
        public List<RpmFreqPoint> currFreq;     // Current RPM Frequency.

        public RpmFreqData()                    // Constructor
        {
            initFreq = new List<RpmFreqPoint>();
            currFreq = new List<RpmFreqPoint>();
            // Clear runs after both lists exist, because it calls Clear on them and would fail on
            // null lists.
            Clear();
        }

        public void Clear()
        {
            seqRead = 0;
            seqWrite = 0;

            channel = GTRpmType.Unknown;
            cylinders = GTEngineType.UNKNOWN;
            stroke = GTEngineStroke.FOUR_STROKE;
            noiseLevel = (byte)0;
            initSampleCount = 0;
            samplingFreq = 0;
            currentRpm = 0;
            initFreq.Clear();
            currFreq.Clear();
        }

        /// <summary>
        /// Reports true once per change and then catches up. Several Update calls between polls
        /// therefore collapse into a single true.
        /// </summary>
        public bool HasNewData()
        {
            if (seqRead == seqWrite)
                return (false);

            // Copying the counter marks the current data as seen, so the next call returns false
            // until Update runs again.
            seqRead = seqWrite;
            return (true);
        }

        /// <summary>
        /// Header fields are read first with a little-endian stream from index. Then magnitude and
        /// frequency pairs are read until the stream position reaches length, so length is an end
        /// offset within buffer, not a count from index.
        /// </summary>
        public void Update(int type, byte[] buffer, int index, int length)
        {
            EndianStream strm = new EndianStream(buffer, EndianStream.ENDIANTYPE.LITTLE_ENDIAN, false);
            strm.Position = index;

            channel = (GTRpmType)strm.ReadByte();
            cylinders = (GTEngineType)strm.ReadByte();
            stroke = (GTEngineStroke)strm.ReadByte();
            noiseLevel = strm.ReadByte();
            initSampleCount = (int)strm.ReadByte();
            samplingFreq = (float)strm.ReadInt16();
            currentRpm = (float)strm.ReadInt16();

            List<RpmFreqPoint> dataPtr;
            int count = (int)strm.ReadByte();

            // Type 0 fills the initial list and any other value fills the current list. The list
            // that is not selected keeps its earlier points.
            if (type == 0)       // Initial Frequency Data.
            {
                dataPtr = this.initFreq;
            }
            else                // Current Frequency Data.
            {
                dataPtr = this.currFreq;
                if (count > 12)
                    count = 12;
            }

            // The selected list is emptied before refilling, so it holds only points from this
            // packet.
            dataPtr.Clear();

            while (strm.Position < length)
            {
                RpmFreqPoint point = new RpmFreqPoint();
                point.magnitude = strm.ReadSingle();
                point.frequency = strm.ReadSingle();

                // A pair whose frequency is negative or 800 or above is still consumed from the
                // stream but not stored.
                if(point.frequency >=0 && point.frequency < 800)
                    dataPtr.Add(point);
            }

            // The counter is raised only after the header and points are stored, so HasNewData
            // never signals a packet that is only partly parsed.
            this.seqWrite++;
        }
    };
}
