/*
 * Keeps the application's settings as public fields, gives them built-in defaults, and saves them
 * as plain text with one value per line. Construction applies the defaults first. It then resolves
 * a data directory under a ProgramData folder in the parent of the application root, creates it,
 * widens its access rights and seeds config.dat there from the installed copy if none exists.
 * LoadSettings reads config.dat back field by field in the same fixed order SaveSettings writes,
 * and falls back to defaults or rewrites the file when it does not match. Separate small files
 * hold the last connection and the last test, with a flag choosing between the gas and smoke
 * variants.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace AutoGasLib
{
    /// <summary>
    /// Callers read and change the public fields directly; nothing reaches disk until SaveSettings,
    /// saveConSettings or saveTestObject is called.
    /// </summary>
    public class GasSettings
    {
        #region Private Constants

        /// <summary>
        /// Both subdirectory names start and end with a backslash, so InitPaths can append them to
        /// the base directory and the path getters can append file names by plain concatenation.
        /// </summary>
        private const string SUBDIR_GASANALYSER    = "\\Gas Analyser AU WiFi\\";
        private const string SUBDIR_GASCALIBRATOR  = "\\Gas Calibrator\\";
        private const string FILE_SETTINGS         = "config.dat";                   /* Length = 76 */
        /// <summary>
        /// Sets both the size of the array SaveSettings fills and the line count LoadSettings
        /// accepts, which also allows one line fewer for files without the average-or-peak entry.
        /// Adding or removing a saved setting means changing this value, the write order and the
        /// read order together.
        /// </summary>
        private const uint   FILE_SETTINGS_LENGTH  = 76;
        /// <summary>
        /// Must be the first line of config.dat; any other first line makes LoadSettings discard
        /// the file and write defaults.
        /// </summary>
        private const string FILE_SETTINGS_VERSION = "SETTINGS V2.0";
        private const string FILE_LASTGASCON       = "last_gas_connection.dat";
        private const string FILE_LASTSMOKECON     = "last_smoke_connection.dat";
        private const string FILE_LASTTEST         = "last_gas_test.dat";
        private const string FILE_LASTSMOKETEST    = "last_smoke_test.dat";
        private const string DIR_CALIB_TOKENS      = "Tokens";

        // Escapes for line break characters stored in the settings file
        private const string EscapeCR              = "%$%CR%";
        /// <summary>
        /// A station address may contain line breaks, which would split it over several lines and
        /// shift every later setting. SaveSettings swaps CR and LF for these markers and
        /// LoadSettings swaps them back, so "1 Main St\r\nCity" is stored as "1 Main
        /// St%$%CR%%$%LF%City".
        /// </summary>
        private const string EscapeLF              = "%$%LF%";

        #endregion Private Constants

        #region Public Variables

        // COM Port settings

        /// Name of COM port to use
        public string comPortName;

        /// Baudrate of COM port to use
        public int comPortBaudrate;

        /// For COM port: System.IO.Ports.Parity
        public System.IO.Ports.Parity comPortParity;

        /// For COM Port: System.IO.Ports.StopBits
        public System.IO.Ports.StopBits comPortStopBits;

        /// Com Port data bits (7,8)
        public int comPortDataBits;

        /// Com Port RTS control method (hardwrae or software)
        public bool comPortIsRtsMode;

        /// Type of RPM input mode
        public GTRpmType rpmType;

        /// For exhaust measurement units

        /// Unit Type (Metric or Imperial)
        public UnitType units;

        /// Test result report file (e.g. Gas Test Report.htm)
        public string templateFile_Test;

        /// Type of connection (Channels)
        public Channels connectionType;
        /// <summary>
        /// Second channel, saved right after connectionType in both config.dat and the
        /// last-connection file, alongside rs232Port2.
        /// </summary>
        public Channels connectionType2;

        /// <summary>
        /// rs232Port and rs232Port2 are also written to the last-connection file; zigbeePort and
        /// bluetoothPort go only into config.dat.
        /// </summary>
        public string zigbeePort;
        public string bluetoothPort;
        public string rs232Port;
        public string rs232Port2;

        // WiFi settings
        public WiFiModes wifimode;      /// Mode of WiFi connection (AP or STA)
        /// <summary>
        /// ssidgas and ipaddr are stored in both config.dat and the last-connection file, so a
        /// later readConSettings replaces the values LoadSettings loaded.
        /// </summary>
        public string ssidgas;     /// SSID of WiFi module
        public string ipaddr;          /// IP Address of WiFi module
        /// <summary>
        /// Given a default in SetDefaults but neither written to nor read from any file here.
        /// </summary>
        public string ipaddrsmoke;
        /// <summary>
        /// Kept as text, so any string round-trips unchanged and nothing is parsed on load.
        /// </summary>
        public string tcpsocket;
        public string userName;        /// Login name
        public string password;        /// Password
        public string serialNo;        /// Serial Number

        /// <summary>
        /// SetDefaults replaces this object, so a reference taken before a reset keeps the old
        /// instance; its Name, Number and Address are stored as three consecutive lines.
        /// </summary>
        public GTVehicleTestStation testStation;        /// Test Station Info
        /// <summary>
        /// Round-trips as one tab-separated line through ToCsvLine and the string constructor; if
        /// that line fails to parse, a fresh TestCondition is used without loadDefaults being
        /// applied.
        /// </summary>
        public EmissionsDb.TestCondition testConditions;

        /// Test Method
        public GTMethod testMethod;

        /// For smokemeter measurement units
        public SmokeUnit unitSmoke;

        /// Importantly remember whether or not we have performed a weekly check
        /// during the current installation session.
        public bool weeklyCheck;

        /// For settings data file
        public bool isChanged;

        /// Is it gas analyser app? - required to support settings separation
        public bool isGasAnalyser;

        /// Is it combo product? Gas Analyser + Smoke Meter (VII-COMBO)
        /// Set this true for VII-COMBO. Default is false
        public bool isCombo;

        /// Reference Filter of Smoke Meter
        public float smokeRefFilter;

        public bool chkOptStallOrFastIdle;   /// Optimum Stall or Fast Idle

        /// Number of seconds for engine response time assessment
        public int testResponseTimeInitIdle; ///< Response time in Initial Idle
        public int testResponseTimeFastIdle; ///< Response time in Fast Idle
        public int testResponseTimeIdle;     ///< Response time in Idle

        /// If applicable - force the default exhaust gas emissions limits
        public bool forceDefaultLimits;

        /// Vehicle settings
        public int    vehicleYear;        ///< Initial vehicle registration as year
        public int    vehicleMonth;       ///< Initial vehicle registration as month
        public string vehicleMake;        ///< Vehicle make
        public string vehicleModel;       ///< Vehicle model
        public string vehicleSeries;      ///< Vehicle model series
        public int    vehicleCylinders;   ///< Vehicle engine cylinders

        public bool   reportShowATQ;      ///< Whether to show ATQ equivalent values in the report

        public string lastExaminerId;     ///< Saved last vehicle examiner/tester ID
        /// <summary>
        /// Written with long.ToString and read with Convert.ToInt64; 0 is both the SetDefaults
        /// value and the fallback when the line does not parse.
        /// </summary>
        public long   lastWeeklyCheckDate;///< Saved last weekly check date as ticks

        /// Saved report data
        public bool reportShowVin;
        public bool reportShowYearOfManufacture;
        public bool reportShowBody;
        public bool reportShowEngineCc;
        public bool reportShowLambda;
        public bool reportShowAfr;
        public bool reportShowOilTemp;
        public bool reportShowGraphs;
        public bool reportShowCylinders;

        /// <summary>
        /// In UK builds CheckSettings forces co3decimal to true and coAsPpm to false after every
        /// load, whatever the file holds.
        /// </summary>
        public bool co3decimal;   ///< true: 3 decimal places, false: 2 decimal places
        public bool coAsPpm;      ///< true: 1/1e6  false: 1/100

        // Test parameters

        /// If true, skip oil temp check in idle test (even if a VII-5000 is configured as Idle Oil Temp logger
        public bool testParamSkipOilTempCheck;

        /// 0 = Average NDIR continuous average, 1 = NDIR discrete peaks
        public int testParamAverageOrPeak;

        /// Pre-test engine response and stabilise seconds for initial idle and fast idle stages (before measurements)
        public int testParamPreludeTimeInitIdle;
        public int testParamPreludeTimeFastIdle;
        /// <summary>
        /// Has no storage of its own; reads and writes go to testParamPreludeTimeInitIdle, so both
        /// names always see the same value.
        /// </summary>
        public int testParamPreludeTime { get { return testParamPreludeTimeInitIdle; } set { testParamPreludeTimeInitIdle = value; } }
        /// <summary>
        /// Not reset by SetDefaults and not stored in any file, so it keeps whatever the caller
        /// last assigned (false on a new instance).
        /// </summary>
        public bool enableGasTestForDiesel;

        // Skip first idle test at initial idle, after Fast Idle if have
        public bool testParamSkipFirstIdleTest;
        // Perform 2nd fast idle (FID2) test after FID and returning to Idle (for newer Australian NSW models only)
        public bool testParamPerform2ndFastIdle;

        /// Units for odometer
        public OdometerUnit unitOdometer;

        /// <summary>
        /// The three test method enums are stored as byte values and read back through a byte cast.
        /// </summary>
        public GTMethodOfLoading testMethodLoading;
        public GTMethodOfSampling testMethodSampling;
        public GTRegoType testRegoType;

        public bool reportShowVts;
        public bool reportShowLimitOnGraph;
        /// <summary>
        /// The two enable flags and their port names are saved as four consecutive lines, each port
        /// defaulting to COM1.
        /// </summary>
        public bool VosaGasEnabled;
        public string VosaGasPort;
        public bool VosaSmokeEnabled;
        public string VosaSmokePort;

        /// <summary>
        /// webcamEnabled is saved as the third line of config.dat, while webcamName sits near the
        /// end, so the two are not adjacent in the file.
        /// </summary>
        public bool webcamEnabled;
        public string webcamName;

        /// <summary>
        /// Like enableGasTestForDiesel and pauseProcess, this is neither reset by SetDefaults nor
        /// saved.
        /// </summary>
        public bool getOBDOil;

        // True means you cannot run Tests.
        public bool pauseProcess;
        #endregion Public Variables

        #region Private Variables

        // For internal use
        private string m_settingsPath;

        /// <summary>
        /// Set when the application root directory does not exist; LoadSettings then returns false
        /// without touching any file.
        /// </summary>
        private bool   m_has_error;
        /// <summary>
        /// Chooses between the two ProgramData subdirectories and is not persisted. It differs from
        /// the public isGasAnalyser, which SetDefaults resets to true and LoadSettings reads from
        /// the file.
        /// </summary>
        private bool isGasAnalyserApp = true;
        #endregion Private Variables

        #region Public Methods

        /// <summary>
        /// isGasAnalyserApp must be assigned before InitClass, because InitPaths reads it to pick
        /// the data subdirectory.
        /// </summary>
        public GasSettings(bool isGasAnalyser)
        {
            isGasAnalyserApp = isGasAnalyser;
            InitClass();
        }

        /// <summary>
        /// Defaults are applied before the paths are resolved, so every field holds a usable value
        /// even if the directory lookup fails; nothing is read from disk until LoadSettings is
        /// called.
        /// </summary>
        private void InitClass()
        {
            m_settingsPath = "";
            m_has_error    = false;
            SetDefaults();

            InitPaths(Misc.ApplicationRootPath());
        }

        /// <summary>
        /// On success m_settingsPath ends up as the data directory; on failure it stays as the
        /// normalized application root and m_has_error is set.
        /// </summary>
        private void InitPaths(string initSettingsPath)
        {
            // A trailing backslash is added so later concatenation forms valid paths; a null or
            // empty path is left as it is and then fails the existence check below.
            if( (initSettingsPath != null) &&
                (initSettingsPath.Length > 0) &&
                (!initSettingsPath.EndsWith("\\")) &&
                (!initSettingsPath.EndsWith("/"))
              )
            {
                // Path does not end with directory separator -> add
                initSettingsPath += "\\";
            }
            m_settingsPath = initSettingsPath;

            m_has_error    = false;
            if( !Directory.Exists( m_settingsPath ) )
            {
                m_has_error = true;
            } else {
                // Takes the directory that contains the application root. For a root of
                // "C:\Apps\Gas\" the parent is "C:\Apps", which gives "C:\Apps\ProgramData\Gas
                // Analyser AU WiFi\" for the analyser app.
                DirectoryInfo appParent = new DirectoryInfo( m_settingsPath ).Parent;
                // When the application sits in a drive root, Parent is null and the drive root is
                // used instead: "C:\" is trimmed to "C:" and becomes "C:\ProgramData\" plus the
                // subdirectory.
                string baseDir  = (appParent != null) ? appParent.FullName : Path.GetPathRoot( Path.GetFullPath( m_settingsPath ) );
                string dataDir  = baseDir.TrimEnd( '\\' ) + @"\ProgramData"
                                    + (isGasAnalyserApp ? SUBDIR_GASANALYSER : SUBDIR_GASCALIBRATOR);
                string dataFile = dataDir + FILE_SETTINGS;

                // CreateDirectory is outside any try block, so a failure here propagates out of
                // the constructor.
                if( !Directory.Exists( dataDir ) )
                {
                    Directory.CreateDirectory( dataDir );
                }

                // Grants the world SID read, write, append, delete, execute and attribute rights,
                // inherited by subfolders and files, so accounts other than the one that created
                // the folder can update the files. Any failure to change the ACL is ignored, and
                // the directory keeps its existing rights.
                try
                {
                    DirectorySecurity dirSec   = Directory.GetAccessControl(dataDir);
                    // Using this instead of the "Everyone" string.
                    SecurityIdentifier everyone    = new SecurityIdentifier(WellKnownSidType.WorldSid, null);
                    dirSec.AddAccessRule(new FileSystemAccessRule(everyone,
                                                        FileSystemRights.Synchronize
                                                        | FileSystemRights.ReadData | FileSystemRights.WriteData | FileSystemRights.AppendData | FileSystemRights.ReadExtendedAttributes | FileSystemRights.WriteExtendedAttributes
                                                        | FileSystemRights.ExecuteFile | FileSystemRights.ReadAttributes | FileSystemRights.WriteAttributes | FileSystemRights.Delete | FileSystemRights.ReadPermissions,
                                                        InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit | InheritanceFlags.None,
                                                        PropagationFlags.None, AccessControlType.Allow));
                    Directory.SetAccessControl(dataDir, dirSec);
                }
                catch (Exception) {}

                // Seeds the data directory from the config.dat shipped in the application root and
                // never overwrites an existing copy. If the copy fails, the error is shown and
                // LoadSettings later writes defaults because the file is missing.
                if( !File.Exists( dataFile ) )
                {
                    try {
                        File.Copy(initSettingsPath + FILE_SETTINGS, dataFile);
                    } catch( Exception ex ) {
                        Misc.DisplayErrorMsg( "Installation file error:", ex );
                    }
                }
                // From here on every getter resolves inside the data directory, which already ends
                // in a backslash from the subdirectory constant.
                m_settingsPath = dataDir;
            }
        }

        /// <summary>
        /// The getters join names without a separator and rely on m_settingsPath ending in a
        /// backslash; after a failed InitPaths they point into the application root instead.
        /// </summary>
        public string GetSettingsFilePath()
        {
            return m_settingsPath + FILE_SETTINGS;
        }

        public string GetLastGasConFilePath()
        {
            return m_settingsPath + FILE_LASTGASCON;
        }

        public string GetLastSmokeConFilePath()
        {
            return m_settingsPath + FILE_LASTSMOKECON;
        }

        public string GetLastTestFilePath()
        {
            return m_settingsPath + FILE_LASTTEST;
        }

        public string GetLastSmokeTestFilePath()
        {
            return m_settingsPath + FILE_LASTSMOKETEST;
        }

        /// <summary>
        /// Returns the folder path without a trailing separator.
        /// </summary>
        public string GetCalibTokensDirPath()
        {
            return m_settingsPath + DIR_CALIB_TOKENS;
        }

        /// <summary>
        /// Chooses the file from the isGas argument rather than the isGasAnalyser field; an
        /// exception from the existence check yields false.
        /// </summary>
        public bool isConSettingsAvailable(bool isGas)
        {
            bool ret = false;

            if (isGas)
            {
                try
                {
                    if (File.Exists(GetLastGasConFilePath()))
                    {
                        ret = true;
                    }
                }
                catch { }
            }
            else
            {
                try
                {
                    if (File.Exists(GetLastSmokeConFilePath()))
                    {
                        ret = true;
                    }
                }
                catch { }
            }

            return ret;
        }

        /// <summary>
        /// Unlike isConSettingsAvailable, this chooses the gas or smoke file from the public
        /// isGasAnalyser field, so the answer follows whatever LoadSettings or the caller last set.
        /// </summary>
        public bool isTestObjectAvail()
        {
            bool ret = false;

            if (isGasAnalyser)
            {
                try
                {
                    if (File.Exists(GetLastTestFilePath()))
                    {
                        ret = true;
                    }
                }
                catch { }
            }
            else
            {
                try
                {
                    if (File.Exists(GetLastSmokeTestFilePath()))
                    {
                        ret = true;
                    }
                }
                catch { }
            }

            return ret;
        }

        /// <summary>
        /// Writes nine lines in the exact order readConSettings expects, choosing the gas or smoke
        /// file from isGasAnalyser. Null string fields are written as empty lines.
        /// </summary>
        public bool saveConSettings()
        {
            string path;

            if (this.isGasAnalyser)
            {
                path = GetLastGasConFilePath();
            }
            else
            {
                path = GetLastSmokeConFilePath();
            }

            // The array size and the nine assignments must stay in step with readConSettings,
            // which rejects any file that is not exactly nine lines long.
            string[] saveText = new string[9];
            uint pos = 0;

            try
            {
                saveText[pos++] = this.serialNo;
                saveText[pos++] = ((int)this.connectionType).ToString();
                saveText[pos++] = ((int)this.connectionType2).ToString();
                saveText[pos++] = this.rs232Port;
                saveText[pos++] = this.rs232Port2;
                saveText[pos++] = this.comPortBaudrate.ToString();
                saveText[pos++] = ((byte)this.wifimode).ToString();
                saveText[pos++] = this.ssidgas;
                saveText[pos++] = this.ipaddr;
            }
            catch { return false; }

            // WriteAllLines replaces the whole file; an I/O error returns false and leaves the
            // fields unchanged.
            try
            {
                System.IO.File.WriteAllLines(path, saveText);
            }
            catch { return false; }

            return true;
        }

        /// <summary>
        /// Returns false for a null test. Otherwise the file is chosen from isGasAnalyser, and true
        /// is returned once SaveToFile returns; its exceptions are not caught here.
        /// </summary>
        public bool saveTestObject(GasTestType test)
        {
            if (null == test)
            {
                return false;
            }

            string path;

            if (this.isGasAnalyser)
            {
                path = GetLastTestFilePath();
            }
            else
            {
                path = GetLastSmokeTestFilePath();
            }

            test.SaveToFile(path);

            return true;
        }

        /// <summary>
        /// Reads the nine-line file written by saveConSettings into the connection fields and
        /// overwrites any values LoadSettings set; the isGas argument picks the file.
        /// </summary>
        public bool readConSettings(bool isGas)
        {
            string path;

            if (isGas)
            {
                path = GetLastGasConFilePath();
            }
            else
            {
                path = GetLastSmokeConFilePath();
            }

            string[] lines;

            try
            {
                lines = File.ReadAllLines(path);
            }
            catch { return false; }

            if (null == lines)
            {
                return false;
            }

            // A missing or unreadable file has already returned false above. A file with any other
            // line count returns false before any field changes, so the current settings stay
            // intact.
            if (lines.Length != 9)
            {
                return false;
            }

            uint pos = 0;
            // String lines are taken as they are. Numeric lines fall back to RS232, 105000 baud
            // and AP when they do not parse, so an empty baud line gives 105000. A number that
            // does parse is cast without checking that it names an enum member.
            this.serialNo = lines[pos++];
            try { this.connectionType = (Channels)System.Convert.ToInt32(lines[pos++]); } catch { this.connectionType = Channels.RS232; }
            try { this.connectionType2 = (Channels)System.Convert.ToInt32(lines[pos++]); } catch { this.connectionType2 = Channels.RS232; }
            this.rs232Port = lines[pos++];
            this.rs232Port2 = lines[pos++];
            try { this.comPortBaudrate = System.Convert.ToInt32(lines[pos++]);} catch { this.comPortBaudrate = 105000; }
            try { this.wifimode = (WiFiModes)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.wifimode = WiFiModes.AP; }
            this.ssidgas = lines[pos++];
            this.ipaddr = lines[pos++];

            if (lines.Length != pos)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Calls Clear before reading, then ClearMeasurement and ClearResult after reading, in that
        /// order, with the file chosen from isGasAnalyser. Exceptions from these calls are not
        /// caught here, so true only means they all returned.
        /// </summary>
        public bool readTestObject(GasTestType test)
        {
           if (null == test)
            {
                return false;
            }

            // Clear objects for new reading.
            test.Clear();

            string path;

            if (isGasAnalyser)
            {
                path = GetLastTestFilePath();
            }
            else
            {
                path = GetLastSmokeTestFilePath();
            }

            test.ReadFromFile(path);
            test.ClearMeasurement();
            test.ClearResult();

            return true;
        }

        /// <summary>
        /// Resets the persisted fields and several others to built-in values, and replaces
        /// testStation and testConditions with new objects.
        /// </summary>
        public void SetDefaults()
        {
            // COM Port Defaults
            comPortName          = "";
            // These COM values are overwritten in the connection block further down. The effective
            // defaults are COM1, 105000 baud, no parity, one stop bit, 8 data bits, no RTS and
            // battery RPM input.
            comPortBaudrate      = 0;
            comPortParity = System.IO.Ports.Parity.None;
            comPortStopBits = System.IO.Ports.StopBits.None;
            comPortDataBits      = 0;
            comPortIsRtsMode     = false;
            rpmType              = GTRpmType.Unknown;

            units                = UnitType.Metric;

            connectionType       = Channels.RS232;
            zigbeePort           = "";
            bluetoothPort        = "";
            rs232Port            = "";

            userName             = "";
            password             = "";
            serialNo             = "";
            unitSmoke            = SmokeUnit.Opacity;
            weeklyCheck          = false;        // Last weekly check was performed

            isChanged            = false;
            // Reset to true whatever the constructor was given; only isGasAnalyserApp keeps the
            // constructor argument.
            isGasAnalyser        = true;

            isCombo              = false;        // VII-GAS + SmokeMeter Combo(VII-COMBO)?
            smokeRefFilter       = 37.0F;

            chkOptStallOrFastIdle= false;        // Optimum Stall or Fast Idle

            testResponseTimeInitIdle  = 30;
            testResponseTimeFastIdle  = 15;
            testResponseTimeIdle      = 15;

            forceDefaultLimits       = false;

            // This new instance is filled in by loadDefaults at the end of the method.
            testConditions = new EmissionsDb.TestCondition();

            vehicleYear             = 2000;         // Initial vehicle registration as year
            vehicleMonth            = 1;            // Initial vehicle registration as month
            vehicleMake             = "";           // Vehicle make
            vehicleModel            = "";           // Vehicle model
            vehicleSeries           = "";           // Vehicle model series
            vehicleCylinders        = 4;            // Vehicle engine cylinders - Important to know prior to a fast idle test

            lastExaminerId          = "";           // Save last vehicle examiner/tester ID
            testMethod              = GTMethod.AustralianBasic;

            testStation             = new GTVehicleTestStation();
            // Built from the application root rather than the data directory, so report templates
            // are looked up where the program is installed.
            templateFile_Test = Misc.ApplicationRootPath() + @"Templates\Gas Test Report.htm";

            //Connection settings
            comPortName             = "COM1";
            comPortBaudrate         = 105000;
            comPortParity           = System.IO.Ports.Parity.None;
            comPortStopBits         = System.IO.Ports.StopBits.One;
            comPortDataBits         = 8;
            comPortIsRtsMode        = false;
            rpmType                 = GTRpmType.Battery;

            connectionType          = Channels.RS232;
            connectionType2         = Channels.RS232;
            bluetoothPort           = "COM1";
            rs232Port               = "COM1";
            rs232Port2              = "COM2";
            wifimode                = WiFiModes.AP;
            ssidgas                 = "AUTOGAS00000";
            ipaddr                  = "10.10.10.10";
            ipaddrsmoke             = "...";
            tcpsocket               = "3017";

            zigbeePort              = "COM1";

            serialNo                = "00000";
            userName                = "GUEST";
            password                = "guest";
            // testStation was replaced above, so these assignments land on the new instance.
            testStation.Name        = "Default Test Station";
            testStation.Number      = "Station 123";
            testStation.Address     = "123 Main St, Melbourne";
            lastWeeklyCheckDate     = 0;

            reportShowVin           = true;
            reportShowYearOfManufacture = true;
            reportShowBody          = true;
            reportShowEngineCc      = true;
            reportShowLambda        = true;
            reportShowAfr           = true;
            reportShowOilTemp       = true;
            reportShowGraphs        = true;
            reportShowCylinders     = true;
            reportShowATQ           = false;

            co3decimal              = true;
            coAsPpm                 = false;

            testParamAverageOrPeak  = 0;

            testParamPreludeTimeInitIdle = 60;
            testParamPreludeTimeFastIdle = 0;

            testParamSkipFirstIdleTest   = false;
            testParamPerform2ndFastIdle  = false;
            testParamSkipOilTempCheck    = false;

            testMethodLoading = GTMethodOfLoading.TorqueStall;
            testMethodSampling = GTMethodOfSampling.Direct;
            unitOdometer = OdometerUnit.KM;
            testRegoType = GTRegoType.NumberPlate;

            reportShowVts = true;
            reportShowLimitOnGraph = true;

            VosaGasEnabled   = false;
            VosaGasPort      = "COM1";

            VosaSmokeEnabled = false;
            VosaSmokePort    = "COM1";

            webcamEnabled    = false;
            webcamName       = "";

            // Significant defaults.
            testConditions.loadDefaults();
        }

        /// <summary>
        /// Returns false when the data directory could not be set up or the file cannot be read. A
        /// missing, wrongly sized or wrongly versioned file is replaced by defaults and still
        /// returns true, whatever SaveSettings reports. CheckSettings runs on every path, including
        /// failures.
        /// </summary>
        public bool LoadSettings()
        {
            string[] lines;
            string   path;
            bool     bNeedsOverwriting = false;
            bool     ret = true;

            // Failure occured in init
            if (m_has_error)
            {
                ret = false;
            }
            else
            {
                path = GetSettingsFilePath();
                // The loop runs at most twice: a rejected file sets bNeedsOverwriting, and the
                // next pass writes defaults and exits.
                while (true)
                {
                    // Check for file - if not there or invalid write defaults
                    if (File.Exists(path) == false || bNeedsOverwriting)
                    {
                        SetDefaults();
                        templateFile_Test = Misc.ApplicationRootPath() + @"Templates\Gas Test Report.htm";
                        SaveSettings();
                        break;
                    }

                    try
                    {
                        lines = File.ReadAllLines(path);
                    }
                    catch { ret = false; break; }

                    if (null == lines)
                    {
                        ret = false;
                        break;
                    }

                    // OLD File length is 75, SECOND TIME overwrite file length is 76 lines
                    if (lines.Length != FILE_SETTINGS_LENGTH && lines.Length != FILE_SETTINGS_LENGTH - 1)
                    {
                        bNeedsOverwriting = true;
                        continue;
                    }

                    uint pos = 0;
                    if (lines[pos++] != FILE_SETTINGS_VERSION)
                    {
                        bNeedsOverwriting = true;
                        continue;
                    }

                    // Ordering effects both reading and saving! If adding additional settings it is important that the old file
                    // can still be read correctly without overwriting occurring in a perpetual loop
                    try { this.units   = (UnitType)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.units = UnitType.Metric; }
                    try { this.templateFile_Test = lines[pos++]; } catch { this.templateFile_Test = ""; }
                    try { this.webcamEnabled = System.Convert.ToBoolean(lines[pos++]); } catch { this.webcamEnabled = false; }

                    try { this.comPortName = lines[pos++]; } catch { this.comPortName = "COM1"; }
                    try { this.comPortBaudrate = System.Convert.ToInt32(lines[pos++]); } catch { this.comPortBaudrate = 105000; }
                    try { this.comPortParity = (System.IO.Ports.Parity)System.Convert.ToInt32(lines[pos++]); } catch { this.comPortParity = System.IO.Ports.Parity.None; }
                    try { this.comPortStopBits = (System.IO.Ports.StopBits)System.Convert.ToInt32(lines[pos++]); } catch { this.comPortStopBits = System.IO.Ports.StopBits.One; }
                    try { this.comPortDataBits = System.Convert.ToInt32(lines[pos++]); } catch { this.comPortDataBits = 8; }
                    try { this.comPortIsRtsMode = System.Convert.ToBoolean(lines[pos++]); } catch { this.comPortIsRtsMode = false; }
                    try { this.rpmType = (GTRpmType)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.rpmType = GTRpmType.Battery; }

                    try { this.connectionType = (Channels)System.Convert.ToInt32(lines[pos++]); } catch { this.connectionType = Channels.RS232; }
                    try { this.connectionType2 = (Channels)System.Convert.ToInt32(lines[pos++]); } catch { this.connectionType2 = Channels.RS232; }
                    // Plain string lines need no try block, because the length check above
                    // guarantees these indexes exist.
                    this.bluetoothPort = lines[pos++];
                    this.rs232Port = lines[pos++];
                    this.rs232Port2 = lines[pos++];
                    this.zigbeePort = lines[pos++];
                    try { this.wifimode = (WiFiModes)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.wifimode = WiFiModes.AP; }
                    this.ssidgas = lines[pos++];
                    this.ipaddr = lines[pos++];
                    try { this.tcpsocket = lines[pos++]; } catch { this.tcpsocket = "3017"; }
                    this.serialNo = lines[pos++];
                    this.userName = lines[pos++];
                    this.password = lines[pos++];

                    try { this.testMethod = (GTMethod)System.Convert.ToByte(lines[pos++]); } catch { this.testMethod = GTMethod.AustralianBasic; }
                    this.testStation.Name = lines[pos++];
                    this.testStation.Number = lines[pos++];
                    // Restores the line breaks that SaveSettings escaped.
                    this.testStation.Address = lines[pos++].Replace(EscapeCR, "\r").Replace(EscapeLF, "\n");

                    try { this.unitSmoke = (SmokeUnit)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.unitSmoke = SmokeUnit.Opacity; }
                    try { this.weeklyCheck = System.Convert.ToBoolean(lines[pos++]); } catch { this.weeklyCheck = false; }
                    try { this.isGasAnalyser = System.Convert.ToBoolean(lines[pos++]); } catch { this.isGasAnalyser = true; }
                    try { this.isCombo = System.Convert.ToBoolean(lines[pos++]); } catch { this.isCombo = false; }
                    // Convert.ToSingle uses the current culture, as does the float ToString in
                    // SaveSettings, so the decimal separator is read back as it was written under
                    // the same culture settings.
                    try { this.smokeRefFilter = System.Convert.ToSingle(lines[pos++]); } catch { this.smokeRefFilter = 37.0F; }
                    try { this.chkOptStallOrFastIdle = System.Convert.ToBoolean(lines[pos++]); } catch { this.chkOptStallOrFastIdle = false; }
                    try { this.testResponseTimeInitIdle = System.Convert.ToInt32(lines[pos++]); } catch { this.testResponseTimeInitIdle = 30; }
                    try { this.testResponseTimeFastIdle = System.Convert.ToInt32(lines[pos++]); } catch { this.testResponseTimeFastIdle = 15; }
                    try { this.testResponseTimeIdle = System.Convert.ToInt32(lines[pos++]); } catch { this.testResponseTimeIdle = 15; }
                    try { this.forceDefaultLimits = System.Convert.ToBoolean(lines[pos++]); } catch { this.forceDefaultLimits = false; }
                    // Splits the tab-separated line written by ToCsvLine("\t").
                    try { this.testConditions = new EmissionsDb.TestCondition(lines[pos++], "\t"); } catch { this.testConditions = new EmissionsDb.TestCondition(); }

                    try { this.vehicleMake = lines[pos++]; } catch {}
                    try { this.vehicleModel = lines[pos++]; } catch {}
                    try { this.vehicleSeries = lines[pos++]; } catch {}
                    try { this.vehicleCylinders = System.Convert.ToInt32(lines[pos++]); } catch { this.vehicleCylinders = 4; }
                    try { this.vehicleYear = System.Convert.ToInt32(lines[pos++]); } catch { this.vehicleYear = 2000; }
                    try { this.vehicleMonth = System.Convert.ToInt32(lines[pos++]); } catch { this.vehicleMonth = 1; }
                    try { this.lastExaminerId = lines[pos++]; } catch { this.lastExaminerId = "-"; }
                    try { this.lastWeeklyCheckDate = System.Convert.ToInt64(lines[pos++]); } catch { this.lastWeeklyCheckDate = 0; }

                    try { this.reportShowVin = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowVin = true; }
                    try { this.reportShowYearOfManufacture = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowYearOfManufacture = true; }
                    try { this.reportShowBody = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowBody = true; }
                    try { this.reportShowEngineCc = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowEngineCc = true; }

                    try { this.co3decimal = System.Convert.ToBoolean(lines[pos++]); } catch { this.co3decimal = true; }
                    try { this.coAsPpm = System.Convert.ToBoolean(lines[pos++]); } catch { this.coAsPpm = true; }

                    // Only the 76-line layout carries this value. In a 75-line file the next line
                    // is the initial idle prelude time, so pos is not advanced and the value
                    // defaults to 0.
                    if (lines.Length == FILE_SETTINGS_LENGTH)
                    {
                        try { this.testParamAverageOrPeak = System.Convert.ToInt32(lines[pos++]); } catch { this.testParamAverageOrPeak = 0; }
                    }
                    else
                    {
                        this.testParamAverageOrPeak = 0;
                    }

                    try { this.testParamPreludeTimeInitIdle = System.Convert.ToInt32(lines[pos++]); } catch { this.testParamPreludeTimeInitIdle = 60; }
                    try { this.testParamPreludeTimeFastIdle = System.Convert.ToInt32(lines[pos++]); } catch { this.testParamPreludeTimeFastIdle = 0; }
                    try { this.testParamSkipFirstIdleTest = System.Convert.ToBoolean(lines[pos++]); } catch { this.testParamSkipFirstIdleTest = false; }
                    try { this.testParamPerform2ndFastIdle = System.Convert.ToBoolean(lines[pos++]); } catch { this.testParamPerform2ndFastIdle = false; }
                    try { this.testParamSkipOilTempCheck = System.Convert.ToBoolean(lines[pos++]); } catch { this.testParamSkipOilTempCheck = false; }

                    try { this.reportShowLambda = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowLambda = false; }
                    try { this.reportShowAfr = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowAfr = false; }
                    try { this.reportShowOilTemp = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowOilTemp = false; }

                    try { this.unitOdometer = (OdometerUnit)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.unitOdometer = OdometerUnit.KM; }

                    try { this.reportShowGraphs = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowGraphs = false; }

                    try { this.testMethodLoading = (GTMethodOfLoading)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.testMethodLoading = GTMethodOfLoading.TorqueStall; }
                    try { this.testMethodSampling = (GTMethodOfSampling)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.testMethodSampling = GTMethodOfSampling.Direct; }
                    try { this.testRegoType = (GTRegoType)(byte)System.Convert.ToInt32(lines[pos++]); } catch { this.testRegoType = GTRegoType.NumberPlate; }

                    try { this.reportShowVts = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowVts = true; }
                    try { this.reportShowLimitOnGraph = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowLimitOnGraph = true; }

                    try { this.VosaGasEnabled   = System.Convert.ToBoolean(lines[pos++]); } catch { this.VosaGasEnabled   = false; }
                    try { this.VosaGasPort      = lines[pos++]; }                           catch { this.VosaGasPort      = "COM1"; }
                    try { this.VosaSmokeEnabled = System.Convert.ToBoolean(lines[pos++]); } catch { this.VosaSmokeEnabled = false; }
                    try { this.VosaSmokePort    = lines[pos++]; }                           catch { this.VosaSmokePort    = "COM1"; }

                    try { this.webcamName       = lines[pos++]; }                           catch { this.webcamName       = ""; }

                    try { this.reportShowCylinders = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowCylinders = true; }
                    try { this.reportShowATQ       = System.Convert.ToBoolean(lines[pos++]); } catch { this.reportShowATQ = false; }

                    // A 75-line file reads 75 values and a 76-line file reads 76, so pos equals
                    // the length and loading ends here.
                    if (lines.Length == pos)
                    {
                        break;
                    }

                    bNeedsOverwriting = true;
                }
            }

            // Applies the UK overrides in memory even when the file holds other values; they reach
            // disk only at the next SaveSettings call.
            CheckSettings();

            return ret;
        }

        /// <summary>
        /// When Config.IsBuildUK() returns true, forces the CO format, several report flags, miles
        /// for the odometer and absorption for smoke; otherwise nothing changes.
        /// </summary>
        public void CheckSettings()
        {
            if (Config.IsBuildUK())
            {
                co3decimal         = true;
                coAsPpm            = false;

                reportShowGraphs   = false;
                reportShowLimitOnGraph = false;
                reportShowOilTemp  = true;
                reportShowVin      = true;
                reportShowVts      = true;

                testParamSkipOilTempCheck = false;

                unitOdometer       = OdometerUnit.MILE;
                unitSmoke          = SmokeUnit.Absorption;
            }
        }

        /// <summary>
        /// Builds all 76 lines in the order LoadSettings reads them, then writes them with one
        /// WriteAllLines call that replaces the file. Any exception while building, such as a null
        /// testStation.Address or testConditions, returns false without touching the file. Null
        /// string fields become empty lines.
        /// </summary>
        public bool SaveSettings()
        {
            string[] lines = new string[FILE_SETTINGS_LENGTH];
            uint pos = 0;
            lines[pos++] = FILE_SETTINGS_VERSION;

            bool ret = false;

            try
            {
                lines[pos++] = ((byte)this.units).ToString();
                lines[pos++] = this.templateFile_Test;
                lines[pos++] = this.webcamEnabled.ToString();

                lines[pos++] = this.comPortName;
                lines[pos++] = this.comPortBaudrate.ToString();
                lines[pos++] = ((int)this.comPortParity).ToString();
                lines[pos++] = ((int)this.comPortStopBits).ToString();
                lines[pos++] = this.comPortDataBits.ToString();
                lines[pos++] = this.comPortIsRtsMode.ToString();
                lines[pos++] = ((byte)this.rpmType).ToString();

                lines[pos++] = ((int)this.connectionType).ToString();
                lines[pos++] = ((int)this.connectionType2).ToString();
                lines[pos++] = this.bluetoothPort;
                lines[pos++] = this.rs232Port;
                lines[pos++] = this.rs232Port2;
                lines[pos++] = this.zigbeePort;
                lines[pos++] = ((byte)this.wifimode).ToString();
                lines[pos++] = this.ssidgas;
                lines[pos++] = this.ipaddr;
                lines[pos++] = this.tcpsocket;
                lines[pos++] = this.serialNo;
                lines[pos++] = this.userName;
                lines[pos++] = this.password;

                // Saved as a byte value and read back with Convert.ToByte.
                lines[pos++] = System.Convert.ToString((byte)this.testMethod);

                lines[pos++] = this.testStation.Name;
                lines[pos++] = this.testStation.Number;
                // The escaping keeps a multi-line address on a single line of the file.
                lines[pos++] = this.testStation.Address.Replace("\r", EscapeCR).Replace("\n", EscapeLF);

                lines[pos++] = ((byte)this.unitSmoke).ToString();
                lines[pos++] = this.weeklyCheck.ToString();
                lines[pos++] = this.isGasAnalyser.ToString();
                lines[pos++] = this.isCombo.ToString();
                lines[pos++] = this.smokeRefFilter.ToString();
                lines[pos++] = this.chkOptStallOrFastIdle.ToString();
                lines[pos++] = this.testResponseTimeInitIdle.ToString();
                lines[pos++] = this.testResponseTimeFastIdle.ToString();
                lines[pos++] = this.testResponseTimeIdle.ToString();
                lines[pos++] = this.forceDefaultLimits.ToString();
                lines[pos++] = this.testConditions.ToCsvLine("\t");

                lines[pos++] = this.vehicleMake;
                lines[pos++] = this.vehicleModel;
                lines[pos++] = this.vehicleSeries;
                lines[pos++] = this.vehicleCylinders.ToString();
                lines[pos++] = this.vehicleYear.ToString();
                lines[pos++] = this.vehicleMonth.ToString();
                lines[pos++] = this.lastExaminerId;
                lines[pos++] = this.lastWeeklyCheckDate.ToString();

                lines[pos++] = this.reportShowVin.ToString();
                lines[pos++] = this.reportShowYearOfManufacture.ToString();
                lines[pos++] = this.reportShowBody.ToString();
                lines[pos++] = this.reportShowEngineCc.ToString();

                lines[pos++] = this.co3decimal.ToString();
                lines[pos++] = this.coAsPpm.ToString();

                // Written on every save, so files saved by this method are always in the 76-line
                // layout.
                lines[pos++] = this.testParamAverageOrPeak.ToString();

                lines[pos++] = this.testParamPreludeTimeInitIdle.ToString();
                lines[pos++] = this.testParamPreludeTimeFastIdle.ToString();

                lines[pos++] = this.testParamSkipFirstIdleTest.ToString();
                lines[pos++] = this.testParamPerform2ndFastIdle.ToString();
                lines[pos++] = this.testParamSkipOilTempCheck.ToString();

                lines[pos++] = this.reportShowLambda.ToString();
                lines[pos++] = this.reportShowAfr.ToString();
                lines[pos++] = this.reportShowOilTemp.ToString();

                lines[pos++] = ((byte)this.unitOdometer).ToString();
                lines[pos++] = this.reportShowGraphs.ToString();

                lines[pos++] = ((byte)this.testMethodLoading).ToString();
                lines[pos++] = ((byte)this.testMethodSampling).ToString();
                lines[pos++] = ((byte)this.testRegoType).ToString();

                lines[pos++] = this.reportShowVts.ToString();
                lines[pos++] = this.reportShowLimitOnGraph.ToString();

                lines[pos++] = this.VosaGasEnabled.ToString();
                lines[pos++] = this.VosaGasPort;
                lines[pos++] = this.VosaSmokeEnabled.ToString();
                lines[pos++] = this.VosaSmokePort;

                lines[pos++] = this.webcamName;

                lines[pos++] = this.reportShowCylinders.ToString();
                lines[pos++] = this.reportShowATQ.ToString();
            }
            catch { return false; }

            // A write failure returns false and leaves the in-memory fields as they are.
            try
            {
                File.WriteAllLines(GetSettingsFilePath(), lines);
                ret = true;
            }
            catch { return false; }

            return ret;
        }
        #endregion Public Methods
    }
}
