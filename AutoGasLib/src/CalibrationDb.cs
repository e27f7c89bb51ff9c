/*
 * Stores and loads calibration certificates for gas analysers and smoke meters as binary files.
 * Saving serializes a certificate with BinaryWriter into a fixed field order, XORs every byte, and
 * writes the result under a per-year folder with a name built from the serial number, calibration
 * time and current ticks. Opening reverses this: it reads the file, XORs a copy of the bytes back,
 * checks the leading signature, then reads the fields in exactly the order the matching
 * CertificateToBytes wrote them. The version byte after the signature decides which optional
 * blocks the readers expect, so writer and reader order must change together.
 */
namespace AutoGasLib {
    using System;
    using System.Collections.Generic;
    using System.IO;

    /// <summary>
    ///     This class encapsulates interface to calibration database
    ///     It needs root path to locate certificate files
    /// </summary>
    public class CalibrationDb {
        /// <summary>
        /// Result codes for every open and save path; OK is zero, and the two CALIBDB_ names are
        /// aliases sharing the values of OK and CERT_FILE_ALREADY_EXISTS, so a switch cannot list
        /// both members of a pair as separate cases.
        /// </summary>
        public enum CalibDbReturnCodes {
            OK                       = 0,
            CERT_FILE_ALREADY_EXISTS = 1,
            CERT_FILE_NOT_FOUND      = 2,
            CERT_FILE_WRITE_ERROR    = 3,
            CERT_FILE_READ_ERROR     = 4,
            CERT_FILE_DELETE_ERROR   = 5,
            CERT_CONVERT_ERROR       = 6,
            DIRECTORY_ERROR          = 7,
            INVALID_CERTIFICATE      = 8,
            INVALID_SIGNATURE        = 9,
            NOT_SUPPORTED            = 10,
            CALIBDB_SUCCESS = OK, CALIBDB_DUPLICATED_FILE = CERT_FILE_ALREADY_EXISTS
        }

        /// <summary>
        /// UNC root used only when IsAutoTestInternalVersion returns true, which the shown method
        /// never does.
        /// </summary>
        private const string cert_path_root = @"\\fileserver.example\share\AutoTest\Databases\AutoGas\";
        /// <summary>
        /// Extensions appended by GenerateCertFileName, chosen through GetCertificateExtention by
        /// meter type.
        /// </summary>
        private const string cert_ext_gas   = "gcrt";
        private const string cert_ext_smoke = "scrt";

        /// <summary>
        /// First four bytes of every certificate after decoding; readers return INVALID_SIGNATURE
        /// when it differs.
        /// </summary>
        private const uint file_signature = 92702529;
        /// <summary>
        /// Single version byte written right after the signature; readers treat values above 1 as
        /// carrying the ambient block (gas) or a point count (smoke).
        /// </summary>
        private const byte file_version_smoke = 2;
        private const byte file_version_gas = 2;

        /// <summary>
        /// Any meter type other than GasAnalyser falls through to the smoke extension.
        /// </summary>
        public static string GetCertificateExtention(MeterType meter) {
            if (meter == MeterType.GasAnalyser)
                return cert_ext_gas;
            return cert_ext_smoke;
        }

        /// <summary>
        /// Holds no state; an instance exists only so the instance OpenCertificate methods can be
        /// called.
        /// </summary>
        public CalibrationDb() { }

        public void Close() { }

        public static void AssociateGasCertificateFiles() { }

        /// <summary>
        ///     Trim the string to length before '\0' and perform a string0.Trim();
        /// </summary>
        /// <param name="inputstr">input string</param>
        /// <returns>the trimmed string</returns>
        public static string TrimString(string inputstr) {
            // Null input becomes empty, so the method never throws and returns empty for null.
            var str0 = inputstr ?? string.Empty;
            // Cuts at the first NUL, as found in fixed-width text buffers; anything after it is
            // dropped even if printable.
            var zeroIndex = str0.IndexOf('\0');
            if (zeroIndex >= 0)
                str0 = str0.Substring(0, zeroIndex);

            // Example: " A1 \0junk" is cut to " A1 " and trimmed to "A1".
            return str0.Trim();
        }

        public static string GetRootPath() {
            // Because IsAutoTestInternalVersion returns false, the root comes from
            // Misc.ApplicationRootPath(); callers append to it directly, so it must end with a
            // separator for the year folder to become a subfolder.
            return IsAutoTestInternalVersion() ? cert_path_root : Misc.ApplicationRootPath();
        }

        public static string GetRootPath(int year) {
            // Appends the decimal year and a backslash, so a root R with year 42 yields "R42\".
            return GetRootPath() + year + "\\";
        }

        public static string GenerateCertFilePath(GasCalibCert certificate) {
            // The folder follows the certificate's calibration year, not the year the file is
            // saved.
            return GetRootPath(certificate.calDate.Year);
        }

        public static string GenerateCertFilePath(SmokeCalibCert certificate) {
            return GetRootPath(certificate.calDate.Year);
        }

        public static string GenerateCertFileName(GasCalibCert certificate) {
            // Name layout is serial_yyyymmdd-hhmmss_ticks.ext, for example
            // "AB12_yyyymmdd-093005_<ticks>.gcrt" for a gas certificate calibrated at 09:30:05.
            var calibDateString = GetDateTimeString(certificate.calDate);
            var serialNo = TrimString(certificate.deviceInfo.serialNo);
            // DateTime.Now.Ticks is the current time in 100-nanosecond units, so two calls for the
            // same certificate normally produce different names and a saved name cannot be
            // regenerated later.
            var time = DateTime.Now.Ticks;
            return serialNo + "_" + calibDateString + "_" + time + "." + GetCertificateExtention(MeterType.GasAnalyser);
        }

        public static string GenerateCertFileName(SmokeCalibCert certificate) {
            var calibDateString = GetDateTimeString(certificate.calDate);
            var serialNo = TrimString(certificate.deviceInfo.serialNo);
            var time = DateTime.Now.Ticks;
            return serialNo + "_" + calibDateString + "_" + time + "." + GetCertificateExtention(MeterType.SmokeMeter);
        }

        private static string GetCertFilePath(GasCalibCert certificate) {
            // Folder and name are concatenated with no separator added, relying on
            // GetRootPath(int) ending in a backslash; each call yields a fresh name because of the
            // tick component.
            return GenerateCertFilePath(certificate)
                   + GenerateCertFileName(certificate);
        }

        private static string GetCertFilePath(SmokeCalibCert certificate) {
            return GenerateCertFilePath(certificate)
                   + GenerateCertFileName(certificate);
        }

        /// <summary>
        ///     Return date in yyyymmdd string format
        /// </summary>
        /// <param name="dt">The input to convert</param>
        /// <returns>yyyymmdd string</returns>
        public static string GetDateString(DateTime dt) {
            // Each part is zero-padded, so the result is always eight digits for years 1 to 9999,
            // e.g. month 3 day 7 gives "0307" after the year.
            return dt.Year.ToString("0000") + dt.Month.ToString("00") + dt.Day.ToString("00");
        }

        /// <summary>
        ///     Return time in hhmmss string format
        /// </summary>
        /// <param name="dt">The input to convert</param>
        /// <returns>hhmmss string</returns>
        public static string GetTimeString(DateTime dt) {
            // Uses the 24-hour Hour property (0 to 23); 9:05:03 PM gives "210503".
            return dt.Hour.ToString("00") + dt.Minute.ToString("00") + dt.Second.ToString("00");
        }

        /// <summary>
        ///     Convert DateTime to yyyymmdd-hhmmss
        /// </summary>
        /// <param name="dt">The input to convert</param>
        /// <returns>The string conversion</returns>
        public static string GetDateTimeString(DateTime dt) {
            // Joins date and time with a dash, giving fifteen characters such as
            // "yyyymmdd-210503".
            return GetDateString(dt) + "-" + GetTimeString(dt);
        }

        /// <summary>
        ///     Read certificate file into GasCalibCert structure
        /// </summary>
        public CalibDbReturnCodes OpenCertificate(string certFileName, GasCalibCert certificate) {
            // Missing files are reported before any read is attempted.
            if (!File.Exists(certFileName))
                return CalibDbReturnCodes.CERT_FILE_NOT_FOUND;
            byte[] certBytes;
            try {
                // Any I/O failure while reading, such as a locked or unreadable file, becomes
                // CERT_FILE_READ_ERROR.
                certBytes = File.ReadAllBytes(certFileName);
            } catch ( Exception ) {
                return CalibDbReturnCodes.CERT_FILE_READ_ERROR;
            }

            // Decoding, signature and format errors are reported by CertificateFromBytes; the
            // decoded fields go into the supplied certificate.
            return CertificateFromBytes(certBytes, certificate);
        }

        /// <summary>
        ///     Read certificate file into SmokeCalibCert structure
        /// </summary>
        public CalibDbReturnCodes OpenCertificate(string certFileName, SmokeCalibCert certificate) {
            if (!File.Exists(certFileName))
                return CalibDbReturnCodes.CERT_FILE_NOT_FOUND;
            byte[] certBytes;
            try {
                certBytes = File.ReadAllBytes(certFileName);
            } catch ( Exception ) {
                return CalibDbReturnCodes.CERT_FILE_READ_ERROR;
            }

            return CertificateFromBytes(certBytes, certificate);
        }

        /// <summary>
        ///     Convert an array of bytes into a calibration certificate and return it
        /// </summary>
        private CalibDbReturnCodes CertificateFromBytes(byte[] certBytes, GasCalibCert certificate) {
            byte[] tmp;
            try {
                // Decoding works in place, so a copy keeps the caller's array unchanged; a null
                // array throws here and becomes INVALID_CERTIFICATE.
                tmp = (byte[])certBytes.Clone();
            } catch ( Exception ) {
                return CalibDbReturnCodes.INVALID_CERTIFICATE;
            }

            // XOR with the same key restores the bytes CertificateToBytes produced before
            // encoding.
            DecodeCertificateBytes(ref tmp);

            MemoryStream msCert;
            BinaryReader bsCert;
            try {
                // Read-only stream over the decoded copy; BinaryReader reads little-endian values
                // from it.
                msCert = new MemoryStream(tmp, false);
                bsCert = new BinaryReader(msCert);
            } catch ( Exception ) {
                return CalibDbReturnCodes.INVALID_CERTIFICATE;
            }

            try {
                // Header is a four-byte signature then one version byte; a buffer shorter than
                // five bytes throws and ends as INVALID_CERTIFICATE.
                var signature = bsCert.ReadUInt32();
                byte ver      = bsCert.ReadByte();

                // The signature is checked only after both header reads, so a wrong signature on a
                // long enough buffer returns INVALID_SIGNATURE rather than INVALID_CERTIFICATE.
                if (signature != file_signature)
                    return CalibDbReturnCodes.INVALID_SIGNATURE;
                // From here every read must mirror the write order in
                // CertificateToBytes(GasCalibCert); strings are length-prefixed, dates are seven
                // bytes each from ReadDate.
                ReadString(bsCert, ref certificate.deviceInfo.serialNo);
                ReadString(bsCert, ref certificate.deviceInfo.buildDate);
                ReadString(bsCert, ref certificate.deviceInfo.calibDate);
                ReadDate(bsCert, ref certificate.calDate);
                ReadDate(bsCert, ref certificate.deviceInfo.calibDueDate);
                ReadDate(bsCert, ref certificate.deviceInfo.currDateTime);
                ReadString(bsCert, ref certificate.deviceInfo.manufacturer);
                ReadString(bsCert, ref certificate.deviceInfo.modelName);
                ReadString(bsCert, ref certificate.deviceInfo.productName);
                // The model type occupies one byte and is cast straight to the enum without range
                // checking.
                certificate.deviceInfo.modelType = (DEV_MODELTYPE)bsCert.ReadByte();
                certificate.deviceInfo.versionNo = bsCert.ReadSingle();
                ReadDate(bsCert, ref certificate.expiry);
                ReadString(bsCert, ref certificate.gasBenchBoard.BuildDate);
                ReadString(bsCert, ref certificate.gasBenchBoard.SerialNo);
                ReadString(bsCert, ref certificate.gasBenchBoard.VersionNo);
                ReadDate(bsCert, ref certificate.noxSensorInstallDate.InstallDate);
                // Installation counts are four-byte integers.
                certificate.noxSensorInstallDate.NoOfInstallations = bsCert.ReadInt32();
                ReadDate(bsCert, ref certificate.o2SensorInstallDate.InstallDate);
                certificate.o2SensorInstallDate.NoOfInstallations = bsCert.ReadInt32();
                ReadDate(bsCert, ref certificate.tempCalib.calDate);
                certificate.tempCalib.calPoint1.adc  = bsCert.ReadSingle();
                certificate.tempCalib.calPoint1.temp = bsCert.ReadSingle();
                certificate.tempCalib.calPoint2.adc  = bsCert.ReadSingle();
                certificate.tempCalib.calPoint2.temp = bsCert.ReadSingle();
                // The result is stored as a four-byte integer, but only its low byte survives the
                // cast.
                certificate.result                   = (GasCalibResult)(byte)bsCert.ReadInt32();
                // Each gas block is ten singles followed by one double, read by ReadGasData into a
                // new instance.
                ReadGasData(bsCert, ref certificate.refData);
                ReadGasData(bsCert, ref certificate.beforeCalib);
                ReadGasData(bsCert, ref certificate.afterCalib);
                // Version 1 files end after the three gas blocks; for them the ambient object
                // keeps whatever values it had.
                if (ver > 1) ReadAmbientData(bsCert, ref certificate.ambient);
            } catch ( Exception ) {
                // Any exception from a read, including end of stream on a truncated file, maps to
                // INVALID_CERTIFICATE.
                return CalibDbReturnCodes.INVALID_CERTIFICATE;
            }

            bsCert.Close();
            msCert.Close();

            return CalibDbReturnCodes.OK;
        }

        /// <summary>
        ///     Convert an array of bytes into a calibration certificate and return it
        /// </summary>
        private CalibDbReturnCodes CertificateFromBytes(byte[] certBytes, SmokeCalibCert certificate) {
            byte[] tmp;
            try {
                // Copy kept so the in-place decode below leaves the caller's bytes intact; null
                // input ends as INVALID_CERTIFICATE.
                tmp = (byte[])certBytes.Clone();
            } catch ( Exception ) {
                return CalibDbReturnCodes.INVALID_CERTIFICATE;
            }

            // Undoes the XOR applied when the file was written.
            DecodeCertificateBytes(ref tmp);

            MemoryStream msCert;
            BinaryReader bsCert;

            try {
                msCert = new MemoryStream(tmp, false);
                bsCert = new BinaryReader(msCert);
            } catch ( Exception ) {
                return CalibDbReturnCodes.INVALID_CERTIFICATE;
            }

            try {
                // Same five-byte header as the gas format.
                var signature = bsCert.ReadUInt32();
                var ver       = bsCert.ReadByte();

                // The version is recorded on the certificate before the signature check, so it is
                // set even when INVALID_SIGNATURE is returned.
                certificate.version = ver.ToString();

                // A wrong signature stops reading before any other field is touched.
                if (signature != file_signature)
                    return CalibDbReturnCodes.INVALID_SIGNATURE;

                var smokeVer = ver;
                // The smoke layout starts with the bench serial number, unlike the gas layout;
                // order must mirror CertificateToBytes(SmokeCalibCert).
                ReadString(bsCert, ref certificate.benchSerialNo);
                ReadString(bsCert, ref certificate.deviceInfo.serialNo);
                ReadString(bsCert, ref certificate.deviceInfo.buildDate);
                ReadString(bsCert, ref certificate.deviceInfo.calibDate);
                // The top-level serialNo is not stored in the file and is always reset to empty on
                // load.
                certificate.serialNo = "";
                ReadDate(bsCert, ref certificate.calDate);
                ReadDate(bsCert, ref certificate.deviceInfo.calibDueDate);
                ReadDate(bsCert, ref certificate.deviceInfo.currDateTime);
                ReadString(bsCert, ref certificate.deviceInfo.manufacturer);
                ReadString(bsCert, ref certificate.deviceInfo.modelName);
                ReadString(bsCert, ref certificate.deviceInfo.productName);
                certificate.deviceInfo.modelType = (DEV_MODELTYPE)bsCert.ReadByte();
                certificate.deviceInfo.versionNo = bsCert.ReadSingle();

                ReadDate(bsCert, ref certificate.expiry);
                // As in the gas format, the result is a four-byte integer of which only the low
                // byte is kept.
                certificate.result = (GasCalibResult)(byte)bsCert.ReadInt32();

                byte numOfPoint;

                // Version 1 files have no count byte and hold exactly one point; later versions
                // store a count byte, and a stored zero is treated as one point.
                if (smokeVer > 1)
                {
                    numOfPoint = bsCert.ReadByte();

                    if (numOfPoint < 1)
                        numOfPoint = 1;
                }
                else numOfPoint = 1;

                // Any points already on the certificate are discarded.
                certificate.points = new List<SmokeCalibCertPoint>();

                // The first point is always read, whatever the count says.
                var p = new SmokeCalibCertPoint(bsCert);

                certificate.points.Add(p);

                // A second point is read for counts of 2 or more and a third for counts of 3 or
                // more; a count such as 5 still reads only three points here.
                if (smokeVer > 1 && numOfPoint > 1)
                {
                    var p2 = new SmokeCalibCertPoint(bsCert);

                    certificate.points.Add(p2);
                    if (numOfPoint > 2)
                    {
                        var p3 = new SmokeCalibCertPoint(bsCert);
                        certificate.points.Add(p3);
                    }
                }

                // Trailer is five single-byte values then three unsigned 16-bit values, in the
                // same order as the writer.
                certificate.ambientTemperature = bsCert.ReadByte();
                certificate.detectorTemperature = bsCert.ReadByte();
                certificate.gasTemperature = bsCert.ReadByte();
                certificate.tubeTemperature = bsCert.ReadByte();
                certificate.windowFactor = bsCert.ReadByte();

                certificate.ledOffIntensity = bsCert.ReadUInt16();
                certificate.ledOnIntensity = bsCert.ReadUInt16();
                certificate.meterStatus = bsCert.ReadUInt16();
            } catch ( Exception ) {
                return CalibDbReturnCodes.INVALID_CERTIFICATE;
            }

            bsCert.Close();
            msCert.Close();

            return CalibDbReturnCodes.OK;
        }

        /// <summary>
        ///     Write GTGasData to byte stream
        /// </summary>
        private static bool WriteGasData(BinaryWriter bs, GTGasData reading) {
            // Both guards return false without writing anything, leaving the stream unchanged.
            if (bs == null)
                return false;
            if (reading == null)
                return false;
            try {
                // Field order here defines the on-disk gas block and must match the read order in
                // ReadGasData.
                bs.Write(reading.Afr);
                bs.Write(reading.Co);
                bs.Write(reading.Co2);
                bs.Write(reading.Hc);
                bs.Write(reading.Lambda);
                bs.Write(reading.Nox);
                bs.Write(reading.O2);
                bs.Write(reading.Oil);
                bs.Write(reading.Pef);
                bs.Write(reading.Rpm);
                bs.Write(reading.TimeStamp);
            } catch ( Exception ) {
                return false;
            }

            return true;
        }

        /// <summary>
        ///     Read GTGasData from byte stream
        /// </summary>
        private static bool ReadGasData(BinaryReader bs, ref GTGasData reading) {
            // A null reading returns false before the object is replaced, so a null block stays
            // null and no bytes are consumed.
            if (bs == null)
                return false;
            if (reading == null)
                return false;

            // The caller's object is replaced with a fresh instance rather than filled in place.
            reading = new GTGasData();
            try {
                // Reads ten singles then one double; if any read fails, false is returned and the
                // partly filled new instance remains assigned.
                reading.Afr         = bs.ReadSingle();
                reading.Co          = bs.ReadSingle();
                reading.Co2         = bs.ReadSingle();
                reading.Hc          = bs.ReadSingle();
                reading.Lambda      = bs.ReadSingle();
                reading.Nox         = bs.ReadSingle();
                reading.O2          = bs.ReadSingle();
                reading.Oil         = bs.ReadSingle();
                reading.Pef         = bs.ReadSingle();
                reading.Rpm         = bs.ReadSingle();
                reading.TimeStamp   = bs.ReadDouble();
            } catch ( Exception ) {
                return false;
            }

            return true;
        }

        /// <summary>
        ///     Write AmbientCondition to byte stream
        /// </summary>
        private static bool WriteAmbientData(BinaryWriter bs, AmbientCondition ambient) {
            // Null stream or ambient object returns false and writes no bytes.
            if (bs == null)
                return false;
            if (ambient == null)
                return false;
            try {
                // Order temperature, pressure, humidity must match ReadAmbientData.
                bs.Write(ambient.temperature);
                bs.Write(ambient.pressure);
                bs.Write(ambient.humidity);
            } catch ( Exception ) {
                return false;
            }

            return true;
        }

        /// <summary>
        ///     Read AmbientCondition from byte stream
        /// </summary>
        private static bool ReadAmbientData(BinaryReader bs, ref AmbientCondition ambient) {
            if (bs == null)
                return false;
            // Unlike ReadGasData, the existing object is filled in place, so a null ambient
            // consumes no bytes and stays null.
            if (ambient == null)
                return false;
            try {
                // Three singles, twelve bytes in all.
                ambient.temperature = bs.ReadSingle();
                ambient.pressure    = bs.ReadSingle();
                ambient.humidity    = bs.ReadSingle();
            } catch ( Exception ) {
                return false;
            }

            return true;
        }

        /// <summary>
        ///     Read string from the byte sequence to the destination
        /// </summary>
        private static bool ReadString(BinaryReader bs, ref string data) {
            // A null reader returns false and leaves the destination untouched.
            if (bs == null)
                return false;

            try {
                // BinaryReader.ReadString reads a 7-bit encoded length prefix followed by that
                // many UTF-8 bytes, matching BinaryWriter.Write(string).
                data = bs.ReadString();
            } catch {
                // On failure the destination becomes empty, so earlier contents are not kept.
                data = "";
                return false;
            }

            return true;
        }

        /// <summary>
        ///     Append string to byte sequence
        /// </summary>
        private static bool WriteString(BinaryWriter bs, string data) {
            // replace null string with empty string
            if (data == null)
                data = "";
            try {
                // A null writer throws here and is turned into a false return.
                bs.Write(data);
            } catch {
                return false;
            }

            return true;
        }

        private static bool ReadDate(BinaryReader bs, ref DateTime output) {
            // The destination is reset first, so any failure leaves default(DateTime) rather than
            // the old value.
            output = default(DateTime);
            int year, month, day, hh, mm, ss;
            try {
                // Layout is a 16-bit year then month, day, hour, minute and second as single
                // bytes, seven bytes in total.
                year  = bs.ReadUInt16();
                month = bs.ReadByte();
                day   = bs.ReadByte();
                hh    = bs.ReadByte();
                mm    = bs.ReadByte();
                ss    = bs.ReadByte();
            } catch {
                return false;
            }

            try {
                // Out-of-range parts, such as month 0 or day 31 in a 30-day month, make the
                // constructor throw and the method returns false with the default value.
                output = new DateTime(year, month, day, hh, mm, ss);
            } catch {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Only whole seconds are kept; milliseconds and the DateTime kind are not stored, so a
        /// round trip truncates sub-second precision.
        /// </summary>
        private static bool WriteDate(BinaryWriter bs, DateTime data) {
            var year       = data.Year;
            var month      = data.Month;
            var dayOfMonth = data.Day;
            var hh         = data.Hour;
            var mm         = data.Minute;
            var ss         = data.Second;
            try {
                // Year fits in 16 bits for all DateTime years (1 to 9999); other parts fit in a
                // byte.
                bs.Write((ushort)year);
                bs.Write((byte)month);
                bs.Write((byte)dayOfMonth);
                bs.Write((byte)hh);
                bs.Write((byte)mm);
                bs.Write((byte)ss);
            } catch {
                return false;
            }

            return true;
        }

        private static void EncodeCertificateBytes(ref byte[] certBytes)
        {
            // One fixed byte is XORed into every position; applying the same step twice restores
            // the original bytes.
            const byte fixedKey = 0x21;

            // A null array is left as null without error.
            if (certBytes == null)
                return;

            for (var i = 0; i < certBytes.Length; i++)
                certBytes[i] = (byte)(certBytes[i] ^ fixedKey);
        }

        /// <summary>
        /// XOR is its own inverse, so decoding reuses the encoding step.
        /// </summary>
        private void DecodeCertificateBytes(ref byte[] certBytes) {
            EncodeCertificateBytes(ref certBytes);
        }

        /// <summary>
        ///     This function is to cope with the peculiarities of the working environment of the server components. The
        ///     Auto-test part of the project needs to save certificate files to UNC shared folder where as the non-Auto-test part
        ///     needs to save it locally. For this reason this function was introduced.
        /// </summary>
        public static bool IsAutoTestInternalVersion() {
            // Constant false, so GetRootPath always resolves to the application root in this
            // build.
            return false;
        }

        /// <summary>
        ///     This function will save the instance of a certificate into file. The name of the target file is automatically
        ///     generated from information contained in the certificate itself. The target path of the certificate is determined
        ///     by the value returned from the GetRootPath() function
        /// </summary>
        public static CalibDbReturnCodes SaveCertificate(GasCalibCert certificate, bool forceOverride,
            out string outputFile) {
            // The target path comes from GetCertFilePath, which includes current ticks, so
            // forceOverride only matters when a name repeats.
            return SaveCertificate(certificate, forceOverride, out outputFile, GetCertFilePath(certificate));
        }

        public static CalibDbReturnCodes SaveCertificate(GasCalibCert certificate, bool forceOverride,
            out string outputFile, string targetFile) {
            // The output path is set before any check, so callers receive it even when an error
            // code is returned.
            outputFile = targetFile;

            // Serialize the certificate into a byte array
            var cert = CertificateToBytes(certificate);

            // An empty array indicate error in serialization
            if (cert == null)
                return CalibDbReturnCodes.CERT_CONVERT_ERROR;
            // CertificateToBytes reports any serialization failure as an empty array.
            if (cert.Length == 0)
                return CalibDbReturnCodes.CERT_CONVERT_ERROR;
            var fileInfo = new FileInfo(targetFile);
            // check the path to if it exists
            if (fileInfo == null)
                return CalibDbReturnCodes.DIRECTORY_ERROR;
            // CreateDirectory also creates missing parent folders, so the year folder is made on
            // first save in that year.
            if (!Directory.Exists(fileInfo.DirectoryName))
                try {
                    Directory.CreateDirectory(fileInfo.DirectoryName);
                } catch {
                    return CalibDbReturnCodes.DIRECTORY_ERROR;
                }

            // An existing file is deleted first only when forceOverride is set; otherwise nothing
            // is written and CERT_FILE_ALREADY_EXISTS is returned.
            if (fileInfo.Exists)
                if (forceOverride)
                    try {
                        File.Delete(targetFile);
                    } catch {
                        return CalibDbReturnCodes.CERT_FILE_DELETE_ERROR;
                    }
                else
                    return CalibDbReturnCodes.CERT_FILE_ALREADY_EXISTS;

            // try and save the serialized certificate
            try {
                // Writes the encoded bytes in one call; any exception becomes
                // CERT_FILE_WRITE_ERROR.
                File.WriteAllBytes(targetFile, cert);
            } catch {
                return CalibDbReturnCodes.CERT_FILE_WRITE_ERROR;
            }

            return CalibDbReturnCodes.OK;
        }

        /// <summary>
        ///     This function will save the instance of a certificate into file. The name of the target file is automatically
        ///     generated from information contained in the certificate itself. The target path of the certificate is determined
        ///     by the value returned from the GetRootPath() function
        /// </summary>
        public static CalibDbReturnCodes SaveCertificate(SmokeCalibCert certificate, bool forceOverride,
            out string outputFile) {
            // Same flow as the gas overload, using the smoke name and the smoke extension.
            return SaveCertificate(certificate, forceOverride, out outputFile, GetCertFilePath(certificate));
        }

        public static CalibDbReturnCodes SaveCertificate(SmokeCalibCert certificate, bool forceOverride,
            out string outputFile, string targetFile) {
            // Output path is assigned up front, as in the gas overload.
            outputFile = targetFile;

            // Serialize the certificate into a byte array
            var cert = CertificateToBytes(certificate);

            // An empty array indicate error in serialization
            if (cert == null)
                return CalibDbReturnCodes.CERT_CONVERT_ERROR;
            // Empty means CertificateToBytes caught an exception.
            if (cert.Length == 0)
                return CalibDbReturnCodes.CERT_CONVERT_ERROR;
            var fileInfo = new FileInfo(targetFile);
            // check the path to if it exists
            if (fileInfo == null)
                return CalibDbReturnCodes.DIRECTORY_ERROR;
            // Missing folders, including parents, are created before writing.
            if (!Directory.Exists(fileInfo.DirectoryName))
                try {
                    Directory.CreateDirectory(fileInfo.DirectoryName);
                } catch {
                    return CalibDbReturnCodes.DIRECTORY_ERROR;
                }

            // Overwrite requires forceOverride; otherwise the existing file is kept and reported.
            if (fileInfo.Exists)
                if (forceOverride)
                    try {
                        File.Delete(targetFile);
                    } catch {
                        return CalibDbReturnCodes.CERT_FILE_DELETE_ERROR;
                    }
                else
                    return CalibDbReturnCodes.CERT_FILE_ALREADY_EXISTS;

            // try and save the serialized certificate
            try {
                // A failed write after a successful delete is reported as CERT_FILE_WRITE_ERROR.
                File.WriteAllBytes(targetFile, cert);
            } catch {
                return CalibDbReturnCodes.CERT_FILE_WRITE_ERROR;
            }

            return CalibDbReturnCodes.OK;
        }

        /// <summary>
        ///     Convert certificate into binary form
        /// </summary>
        private static byte[] CertificateToBytes(GasCalibCert certificate) {
            // Convert certificate to memory stream
            byte[] outBytes;

            MemoryStream msCert;
            BinaryWriter bsCert;
            try {
                // Growable in-memory stream; its internal buffer can be larger than the data
                // written.
                msCert = new MemoryStream();
                bsCert = new BinaryWriter(msCert);
            } catch ( Exception ) {
                return new byte[0];
            }

            try {
                // Signature then version 2, so readers always expect the ambient block from files
                // written here.
                bsCert.Write(file_signature);
                bsCert.Write(file_version_gas);
                // Each field below defines the on-disk gas layout; reordering it breaks reading of
                // existing files.
                WriteString(bsCert, certificate.deviceInfo.serialNo);
                WriteString(bsCert, certificate.deviceInfo.buildDate);
                WriteString(bsCert, certificate.deviceInfo.calibDate);
                WriteDate(bsCert, certificate.calDate);
                WriteDate(bsCert, certificate.deviceInfo.calibDueDate);
                WriteDate(bsCert, certificate.deviceInfo.currDateTime);
                WriteString(bsCert, certificate.deviceInfo.manufacturer);
                WriteString(bsCert, certificate.deviceInfo.modelName);
                WriteString(bsCert, certificate.deviceInfo.productName);
                bsCert.Write((byte)certificate.deviceInfo.modelType);
                // Version number is forced to a four-byte float to match ReadSingle in the reader.
                bsCert.Write((float)certificate.deviceInfo.versionNo);
                WriteDate(bsCert, certificate.expiry);
                WriteString(bsCert, certificate.gasBenchBoard.BuildDate);
                WriteString(bsCert, certificate.gasBenchBoard.SerialNo);
                WriteString(bsCert, certificate.gasBenchBoard.VersionNo);
                WriteDate(bsCert, certificate.noxSensorInstallDate.InstallDate);
                bsCert.Write(certificate.noxSensorInstallDate.NoOfInstallations);
                WriteDate(bsCert, certificate.o2SensorInstallDate.InstallDate);
                bsCert.Write(certificate.o2SensorInstallDate.NoOfInstallations);
                WriteDate(bsCert, certificate.tempCalib.calDate);
                bsCert.Write(certificate.tempCalib.calPoint1.adc);
                bsCert.Write(certificate.tempCalib.calPoint1.temp);
                bsCert.Write(certificate.tempCalib.calPoint2.adc);
                bsCert.Write(certificate.tempCalib.calPoint2.temp);
                // Result is narrowed to a byte, then widened to a four-byte integer, matching the
                // reader's cast.
                bsCert.Write((int)(byte)certificate.result);
                WriteGasData(bsCert, certificate.refData);
                WriteGasData(bsCert, certificate.beforeCalib);
                WriteGasData(bsCert, certificate.afterCalib);
                // Ambient data is written last, after the three gas blocks.
                WriteAmbientData(bsCert, certificate.ambient);
            } catch ( Exception ) {
                return new byte[0];
            }

            // Position after the last write equals the number of bytes produced.
            var streamLength = (int)bsCert.BaseStream.Position;
            try {
                outBytes = new byte[streamLength];
            } catch ( Exception ) {
                return new byte[0];
            }

            try {
                // GetBuffer returns the stream's whole internal buffer, so copying only
                // streamLength bytes drops the unused tail.
                Array.Copy(msCert.GetBuffer(), outBytes, streamLength);
            } catch ( Exception ) {
                return new byte[0];
            }

            bsCert.Close();
            msCert.Close();

            // Encode the byte stream with a simple XOR operation: NB no intention to make it secure
            EncodeCertificateBytes(ref outBytes);

            // Returned bytes are already XOR-encoded and ready to write to disk.
            return outBytes;
        }

        /// <summary>
        ///     Convert certificate into binary form
        /// </summary>
        private static byte[] CertificateToBytes(SmokeCalibCert certificate) {
            // Convert certificate to memory stream
            byte[] outBytes;

            MemoryStream msCert;
            BinaryWriter bsCert;
            try {
                // Growable in-memory stream for the smoke layout.
                msCert = new MemoryStream();
                bsCert = new BinaryWriter(msCert);
            } catch ( Exception ) {
                return new byte[0];
            }

            try {
                // Header matches the gas format, with the smoke version byte.
                bsCert.Write(file_signature);
                bsCert.Write(file_version_smoke);
                // Field order here defines the smoke layout that
                // CertificateFromBytes(SmokeCalibCert) reads.
                WriteString(bsCert, certificate.benchSerialNo);
                WriteString(bsCert, certificate.deviceInfo.serialNo);
                WriteString(bsCert, certificate.deviceInfo.buildDate);
                WriteString(bsCert, certificate.deviceInfo.calibDate);
                WriteDate(bsCert, certificate.calDate);
                WriteDate(bsCert, certificate.deviceInfo.calibDueDate);
                WriteDate(bsCert, certificate.deviceInfo.currDateTime);
                WriteString(bsCert, certificate.deviceInfo.manufacturer);
                WriteString(bsCert, certificate.deviceInfo.modelName);
                WriteString(bsCert, certificate.deviceInfo.productName);
                bsCert.Write((byte)certificate.deviceInfo.modelType);
                bsCert.Write((float)certificate.deviceInfo.versionNo);
                WriteDate(bsCert, certificate.expiry);
                bsCert.Write((int)(byte)certificate.result);
                // The point count is stored as a single byte ahead of the points; each point
                // serializes itself through its Write method.
                bsCert.Write((byte)certificate.points.Count);
                for (var i = 0; i < certificate.points.Count; i++) {
                    if (i > 3)
                        break;
                    certificate.points[i].Write(bsCert);
                }
                
                // Trailer widths and order must stay in step with the single-byte and 16-bit reads
                // in the reader.
                bsCert.Write(certificate.ambientTemperature);
                bsCert.Write(certificate.detectorTemperature);
                bsCert.Write(certificate.gasTemperature);
                bsCert.Write(certificate.tubeTemperature);
                bsCert.Write(certificate.windowFactor);

                bsCert.Write(certificate.ledOffIntensity);
                bsCert.Write(certificate.ledOnIntensity);
                bsCert.Write(certificate.meterStatus);

            } catch ( Exception ) {
                return new byte[0];
            }

            // Length of written data, used to trim the stream's internal buffer.
            var streamLength = (int)bsCert.BaseStream.Position;
            try {
                outBytes = new byte[streamLength];
            } catch ( Exception ) {
                return new byte[0];
            }

            try {
                // Copies only the written bytes from the internal buffer.
                Array.Copy(msCert.GetBuffer(), outBytes, streamLength);
            } catch ( Exception ) {
                return new byte[0];
            }

            bsCert.Close();
            msCert.Close();

            // Encode the byte stream with a simple XOR operation: NB no intention to make it secure
            EncodeCertificateBytes(ref outBytes);

            // Encoded bytes, ready for File.WriteAllBytes.
            return outBytes;
        }
    }
}
