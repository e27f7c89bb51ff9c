using System;
using System.Management;
using System.Windows.Forms;
using AutoGasLib;

namespace AutoGasLib
{
    //
    // Main configuration.
    // 
    public class Config
    {
        //  ==============================================
        //  IMPORTANT!!!
        //    Change this data as needs, or choose it when building:
        //    -p:Procedure=UK -p:Simulator=true -p:AutoGasAppType=Calibrator (see Directory.Build.props)
        //  ==============================================
#if PROCEDURE_UK
        public static readonly APP_BUILD_PROCEDURE PROCEDURE = APP_BUILD_PROCEDURE.BUILD_UK;
#else
        public static readonly APP_BUILD_PROCEDURE PROCEDURE = APP_BUILD_PROCEDURE.BUILD_AU;
#endif
        /// <summary>
        /// Has effect only in UK builds; see IsCorrelationEnabled.
        /// </summary>
        public static readonly bool FLAG_ENABLE_CORRELATION = false;
        public static readonly bool FLAG_ALLOW_SMOKE_TEST = true;
        public const APPMODE APP_RUNMODE = APPMODE.RELEASED;
        public const APPTYPE APP_TYPE = APPTYPE.PC_SOFTWARE;
#if SIMULATOR
        public static readonly bool FLAG_SIMULATOR = true;
#else
        public static readonly bool FLAG_SIMULATOR = false;
#endif
        public static readonly bool FLAG_HIDE_NONSMOKEMETER_SETTINGS = false;
        public static readonly FIRMWARE_SEL_MODE FLAG_FIRMWARE_SELECTION_MODE =  FIRMWARE_SEL_MODE.ByRegion;

#if APPTYPE_Calibrator
        private static AutoGasAppType autoGasAppType = AutoGasAppType.Calibrator;
#elif APPTYPE_FirmwareUpdator
        private static AutoGasAppType autoGasAppType = AutoGasAppType.FirmwareUpdator;
#elif APPTYPE_DatabaseUpdator
        private static AutoGasAppType autoGasAppType = AutoGasAppType.DatabaseUpdator;
#elif APPTYPE_LicenserCodeGen
        private static AutoGasAppType autoGasAppType = AutoGasAppType.LicenserCodeGen;
#elif APPTYPE_RpmTestApp
        private static AutoGasAppType autoGasAppType = AutoGasAppType.RpmTestApp;
#else
        private static AutoGasAppType autoGasAppType = AutoGasAppType.GasAnalyser;
#endif

        // this must match with smoke meter
        public const string DEVICE_MODEL = "AutoGas \\ AutoSmoke";

        // gas analyser
        private const string APPLICATION_NAME_TESTER = "AutoTest Emission Tester (WiFi_Version)";
        // this must match with smoke meter
        public const String APPLICATION_VERSION = "2.00.14";
        public const String FIRMWARE_VERSION = "2.06";

        // build date of gas meter software
        public const string APPLICATION_BUILT_DATE = "4 April 2025";

        // Calibrator
        private const string APPLICATION_NAME_CALIBRATOR = "AutoTest Emission Calibrator";

        // is this build for AU or UK
        //
        public static bool IsBuildAU()
        {
            // PROCEDURE is fixed at build time, so exactly one of IsBuildAU and IsBuildUK can be
            // true, or neither for other procedures.
            return (PROCEDURE == APP_BUILD_PROCEDURE.BUILD_AU);
        }

        public static bool IsBuildUK()
        {
            return (PROCEDURE == APP_BUILD_PROCEDURE.BUILD_UK);
        }

        /// <summary>
        /// Correlation is never enabled outside a UK build, whatever FLAG_ENABLE_CORRELATION is set
        /// to.
        /// </summary>
        public static bool IsCorrelationEnabled()
        {
            bool enable = false;

            if (IsBuildUK())
            {
                enable = FLAG_ENABLE_CORRELATION;
            }

            return (enable);
        }

        public static string getFirmwareVersion()
        {
            return FIRMWARE_VERSION;
        }

        public static string getAppBuildDate()
        {
            return APPLICATION_BUILT_DATE;
        }

        public static AutoGasAppType getAutoGasAppType()
        {
            return autoGasAppType;
        }

        /// <summary>
        /// Smoke meter configuration.
        /// </summary>
        /// <returns></returns>
        public static bool IsAllowSmokeTest()
        {
            return (FLAG_ALLOW_SMOKE_TEST);
        }

        /// <summary>
        /// AU builds treat the fast idle test as a stall test. GetFastIdleTitle uses the same build
        /// check for its label.
        /// </summary>
        public static bool IsFastIdleAsStall()
        {
            bool enable = false;

            if (IsBuildAU())
            {
                enable = true;
            }

            return (enable);
        }

        /// <summary>
        /// AU builds present opacity as DPM. GetOpacityTitle uses the same build check for its
        /// label.
        /// </summary>
        public static bool IsOpacityAsDpm()
        {
            bool enable = false;

            if (IsBuildAU())
            {
                enable = true;
            }

            return (enable);
        }

        public static bool IsSimulator()
        {
            return (FLAG_SIMULATOR);
        }

        public static bool IsHideNonSmokeMeterSettings()
        {
            return (FLAG_HIDE_NONSMOKEMETER_SETTINGS);
        }


        //--------------------------------------------------------------
        // Returns the application name.
        //--------------------------------------------------------------
        public static string GetApplicationName()
        {
            // Only the calibrator name shows the region. Unlisted app types get a generic name.
            switch (autoGasAppType)
            {
                case AutoGasAppType.GasAnalyser:
                    return (APPLICATION_NAME_TESTER);
                case AutoGasAppType.Calibrator:
                    return (APPLICATION_NAME_CALIBRATOR + " - " + (IsBuildAU() ? "AU MINE BUILD" : "INTERNATIONAL BUILD"));
                case AutoGasAppType.FirmwareUpdator:
                    return ("AutoGas Firmware Updater");
                case AutoGasAppType.DatabaseUpdator:
                    return ("AutoGas Database Updater");
                case AutoGasAppType.LicenserCodeGen:
                    return ("AutoGas Licenser Code Generator");
                case AutoGasAppType.RpmTestApp:
                    return ("AutoGas RPM Tester");
                default:
                    return ("AutoGas Unknown App");
            }
        }

        public static string GetOpacityTitle()
        {
            if (IsBuildAU())
            {
                return ("DPM");
            }

            return ("Opacity");
        }

        public static string GetFastIdleTitle()
        {
            if (IsBuildAU())
            {
                return ("Stall");
            }
            return ("Fast Idle");
        }

        /// <summary>
        /// Shift-and-XOR 16-bit checksum using the 0x1021 polynomial bit. Each character's UTF-16
        /// code is XORed in whole, after the shift. An empty string gives 0.
        /// </summary>
        public static Int16 CalcCrc16(String str)
        {
            Int16 crc = 0;

            foreach (char c in str)
            {
                // crc is signed, so a value with the top bit set is negative; crc & 0x8000 still
                // detects that bit after promotion to int.
                Int16 bit = (Int16)((crc & 0x8000) != 0 ? 0x1021 : 0);
                // Casting to Int16 drops the bits shifted out above bit 15 and keeps the checksum
                // at 16 bits.
                crc = (Int16)((crc << 1) ^ (Int16)c ^ bit);
            }

            return ((Int16)(crc & 0xffff));
        }

        /// <summary>
        /// Same algorithm as CalcCrc16 except each character code is increased by 2 first, so the
        /// two checksums differ for the same text.
        /// </summary>
        public static Int16 CalcSmokeCrc16(String str)
        {
            Int16 crc = 0;

            foreach (char c in str)
            {
                Int16 bit = (Int16)((crc & 0x8000) != 0 ? 0x1021 : 0);
                crc = (Int16)((crc << 1) ^ (Int16)(c + 2) ^ bit);
            }

            return ((Int16)(crc & 0xffff));
        }
    }
}
