/*
 * Keeps licensing state in the current user's registry and encodes license codes as text.
 * LicenseRegistry methods each open the root key through GetRootKey, read or write one named
 * value, then close the key. Most failures come back as return codes (null, -1, 0 or a default
 * DateTime) rather than exceptions. Activation codes are stored under numbered value names, with a
 * separate count that AddDeviceCode appends to. The last-run date is packed into one DWORD so that
 * a run dated earlier than a previous one can be refused. Base32 maps bytes to a 32-character
 * alphabet and back, and MacAddressInfo captures adapter hardware addresses.
 */
using System;
using System.Net.NetworkInformation;
using System.Text;
using System.Windows.Forms;
using System.Security.Cryptography;

namespace AutoGasLib
{
    /// <summary>
    /// LicenseRegistry handles interfacing with the location where the license codes are stored.
    /// It simply comes down currently to accessing the registry.
    /// </summary>
    public class LicenseRegistry
    {
        /// <summary>
        /// Subkey path under HKEY_CURRENT_USER; the other constants are value names inside it.
        /// </summary>
        const string key_autogas_root = "Software\\MelveZo\\AutoGas";
        const string key_license_count = "licensecount";
        const string key_last_run_time = "lastruntime";
        const string key_license_code_prefix = "code";
        const string key_fast_pass_numerator = "fpnumerator";
        const string key_fast_pass_denominator = "fpdenominator";

        public LicenseRegistry()
        {
        }

        /// <summary>
        /// Opens the root key for writing and creates it if it is missing. Returns null only when
        /// both attempts fail. Callers own the returned key and must Close it.
        /// </summary>
        static public Microsoft.Win32.RegistryKey GetRootKey()
        {
            Microsoft.Win32.RegistryKey rk = null;
            try
            {
                rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key_autogas_root, true);
            }
            catch
            {
                rk = null;
            }
            if (rk == null)
            {
                try
                {
                    rk = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(key_autogas_root);
                }
                catch
                {
                    return null;
                }
            }
            return rk;
        }

        /// <summary>
        /// Read the last date this application has been run.
        /// </summary>
        /// <returns>A DateTime at 00:00:00.000 for the last day the program has been run.</returns>
        static public DateTime ReadLastRunDate()
        {
            Microsoft.Win32.RegistryKey rk = null;
            rk = GetRootKey();
            if (rk != null)
            {
                Int32 ret;
                try
                {
                    // A missing value makes GetValue return null, and a value of another type
                    // fails the cast; in both cases the cast throws and control goes to err, which
                    // returns a default DateTime.
                    ret = (Int32)rk.GetValue(key_last_run_time);
                }
                catch
                {
                    goto err;
                }
                rk.Close();
                // Unpacks the layout written by WriteLastRunDate: the year offset from 2000 in
                // bits 16-23, the month in bits 8-15 and the day in bits 0-7.
                Int32 year = ((ret >> 16) & 0xFF) + 2000; // This allows support until year 2100, later moves back to 2000.
                Int32 month = (ret >> 8) & 0xFF;
                Int32 day = (ret) & 0xFF;
                // Clamps out-of-range fields so the DateTime constructor usually succeeds.
                if (day > 31) day = 31;
                if (month > 12) month = 12;
                if (year > 2100) year = 2000;
                if (day == 0) day = 1;
                if (month == 0) month = 1;
                DateTime dt;
                try
                {
                    // A day past the end of its month, such as day 30 of month 2, still throws
                    // here and falls back to a default DateTime.
                    dt = new DateTime(year, month, day);
                }
                catch
                {
                    dt = new DateTime();
                }
                return dt;
            }
        err:
            if (rk != null)
            {
                try
                {
                    rk.Close();
                }
                catch
                {
                }
            }
            return new DateTime();  // Invalid date
        }

        /// <summary>
        /// Write the last day's run time on time limited licenses.
        /// </summary>
        /// <param name="dt">The time point to write</param>
        /// <returns>1=OK,0=invalid,negative=failure</returns>
        static public int WriteLastRunDate(DateTime dt)
        {
            // Returns 0 and writes nothing when the stored date is more than two whole days after
            // dt. For example, a stored date 3 days later is refused, while one 2 days later is
            // overwritten. The comparison only runs when the stored year reaches
            // Licensing.MIN_YEAR.
            Microsoft.Win32.RegistryKey rk = null;
            UInt32 ret;            
            DateTime today = ReadLastRunDate();
            int year, month, day;
            if (today.Year >= Licensing.MIN_YEAR)
            {
                if (today.Subtract(dt).Days > 2)
                {
                    return 0;   // run time earlier than previous use with 2 day buffer
                }
            }
            year = dt.Year;
            month = dt.Month;
            day = dt.Day;
            // Keeps the year offset within 0-100 so it fits the byte that ReadLastRunDate decodes.
            if (year < 2000) year = 0;
            else
            {
                year = year - 2000;
                if (year > 100) year = 100;
            }
            ret = (UInt32)((year << 16) | (month << 8) | day);
            rk = GetRootKey();
            if (rk != null)
            {
                try
                {
                    rk.SetValue(key_last_run_time, ret, Microsoft.Win32.RegistryValueKind.DWord);
                }
                catch
                {
                    goto err;
                }
                rk.Close();
                return 1;     // OK
            }
        err:
            if (rk != null)
            {
                try
                {
                    rk.Close();
                }
                catch
                {
                }
            }
            return -1;
        }

        /// <summary>
        /// Reads the string stored under the prefix plus the decimal index, for example index 2
        /// reads "code2". Returns null when the value is missing, is not a string, or the key
        /// cannot be opened.
        /// </summary>
        static public string ReadActivationCode(int index)
        {
            Microsoft.Win32.RegistryKey rk = null;
            rk = GetRootKey();
            if (rk != null)
            {
                string ret;
                try
                {
                    ret = (string)rk.GetValue(key_license_code_prefix + index.ToString());
                }
                catch
                {
                    goto err;
                }
                rk.Close();
                return ret;
            }
        err:
            if (rk != null)
            {
                try
                {
                    rk.Close();
                }
                catch
                {
                }
            }
            return null;
        }

        static public int WriteActivationCode(int index, string value)
        {
            Microsoft.Win32.RegistryKey rk = null;
            rk = GetRootKey();
            if (rk != null)
            {
                try
                {
                    rk.SetValue(key_license_code_prefix + index.ToString(), value, Microsoft.Win32.RegistryValueKind.String);
                }
                catch
                {
                    goto err;
                }
                rk.Close();
                return 1;
            }
        err:
            if (rk != null)
            {
                try
                {
                    rk.Close();
                }
                catch
                {
                }
            }
            return -1;   // Error writing
        }

        /// <summary>
        /// When the count value is missing or unreadable, writes 0 and returns 0. It returns -1
        /// only when the root key cannot be opened.
        /// </summary>
        static public int ReadCount()
        {
            Microsoft.Win32.RegistryKey rk = GetRootKey();
            if (rk != null)
            {
                Int32 ret;
                try
                {
                    ret = (Int32)rk.GetValue(key_license_count);
                }
                catch
                {
                    ret = 0;
                    rk.SetValue(key_license_count, ret, Microsoft.Win32.RegistryValueKind.DWord);
                }
                rk.Close();
                return ret;
            }
            return -1; // No license found
        }

        /// <summary>
        /// Returns the value it wrote, or -1 when the key cannot be opened or the write fails.
        /// </summary>
        static public int WriteCount(int value)
        {
            Microsoft.Win32.RegistryKey rk = GetRootKey();
            if (rk != null)
            {
                try
                {
                    rk.SetValue(key_license_count, value, Microsoft.Win32.RegistryValueKind.DWord);
                }
                catch
                {
                    goto err;
                }
                rk.Close();
                return value;
            }
        err:
            return -1; // No license found
        }

        static public int AddDeviceCode(int iserialno, string activationCode)
        {
            // Codes are compared in upper case with surrounding whitespace removed, so differences
            // in case or padding do not create duplicates.
            activationCode = activationCode.ToUpper().Trim();
            int i;
            LicenseItems items = Licensing.GetRegisteredDevices();
            if (items.items != null)
            {
                for (i = 0; i < items.count; i++)
                {
                    // Guards against a registered count larger than the array that backs it.
                    if (i < items.items.Length)
                    {
                        if (items.items[i].activationCode.ToUpper().Trim() == activationCode)
                        {
                            // Already stored, success
                            return 1;
                        }
                    }
                }
            }
            // Not in the list
            i = ReadCount();
            // Appends at the index equal to the current count, then raises the count; for example,
            // a count of 2 stores the code as "code2" and the count becomes 3. The method returns
            // 1 whether the code was new or already stored.
            WriteActivationCode(i, activationCode);
            if (i >= 0) WriteCount(i + 1);
            return 1;
        }

        /// <summary>
        /// Returns a fraction rather than a percent. If either value is missing, both are reset to
        /// 60 and 100, giving 0.6. A stored denominator of 0 yields Infinity or NaN from the float
        /// division rather than an exception.
        /// </summary>
        static public float ReadFastPassPercentage()
        {
            Microsoft.Win32.RegistryKey rk = GetRootKey();
            if (rk != null)
            {
                Int32 num, den;
                try
                {
                    num = (Int32)rk.GetValue(key_fast_pass_numerator);
                    den = (Int32)rk.GetValue(key_fast_pass_denominator);
                }
                catch
                {
                    num = 60;
                    rk.SetValue(key_fast_pass_numerator, num, Microsoft.Win32.RegistryValueKind.DWord);
                    den = 100;
                    rk.SetValue(key_fast_pass_denominator, den, Microsoft.Win32.RegistryValueKind.DWord);
                }
                rk.Close();
                return (float)num / (float)den;
            }
            return -1;  // No data

        }
    }

    /// <summary>
    /// Base32 encoding and decoding for license codes, using a custom alphabet.
    /// </summary>
    public class Base32
    {
        /// <summary>
        /// Alphabet comprises of the digits 1-9 and the letters A-Z, excluding 0, I, O and V.
        /// Leaves us an alphabet of 2^5 characters.
        /// </summary>
        const string Clist = "123456789ABCDEFGHJKLMNPQRSTUWXYZ";
        /// <summary>
        /// Clist is in ascending ordinal order (digits before letters), which Array.BinarySearch in
        /// Decode relies on.
        /// </summary>
        static readonly char[] Clistarr = Clist.ToCharArray();

        /// <summary>
        /// Encode the given array into Base32
        /// </summary>
        /// <param name="data">Array to encode into Base32</param>
        /// <returns></returns>
        static public String Encode(byte[] data)
        {
            // Takes the bits of each byte least significant first and packs every 5 bits, least
            // significant first, into one alphabet index. n bytes give ceil(8n/5) characters; for
            // example, a single 0xFF gives 31 then 7, which is "Z8".
            System.Text.StringBuilder result = new System.Text.StringBuilder();
            byte at;
            byte nexti;
            int i = 0;
            nexti = 0;
            for (int n = 0; n < data.Length; n++)
            {
                at = data[n];
                for (int k = 0; k < 8; k++)
                {
                    if ((at & (1 << k)) != 0)
                        nexti = (byte)(nexti | (1 << i));
                    i += 1;
                    if (i >= 5)
                    {
                        if (nexti < Clistarr.Length)
                        {
                            result.Append(Clistarr[nexti]);
                        }
                        nexti = 0;
                        i = 0;
                    }
                }
            }
            // Emits the final partial group, with its missing high bits left at zero.
            if (i > 0)
            {
                if (nexti < Clistarr.Length)
                {
                    result.Append(Clistarr[nexti]);
                }
            }
            return result.ToString().ToUpper();
        }

        /// <summary>
        /// Decode the given string back to byte array
        /// </summary>
        /// <param name="strEncoded">Input string to decode into byte array</param>
        /// <returns></returns>
        static public byte[] Decode(string strEncoded)
        {
            byte i, n;
            // Each character carries only 5 bits, so three bytes per character is far more than
            // the ceil(5·Length/8) bytes that can actually be produced.
            byte[] binaryData = new byte[strEncoded.Length * 3]; // maximum returning size
            // Upper-casing makes decoding case-insensitive. Characters outside the alphabet,
            // including 0, I, O and V, fail the search and are skipped.
            strEncoded = strEncoded.ToUpper();
            char[] arrCoded = strEncoded.ToCharArray();
            i = 0;
            int r;
            int j = 0;
            n = 0;
            int acnt = 0;
            for (int q = 0; q < arrCoded.Length; q++)
            {
                r = Array.BinarySearch(Clistarr, arrCoded[q]);
                if (r >= 0)
                {
                    i = (byte)r;
                    for (int k = 0; k < 5; k++)
                    {
                        if ((i & (1 << k)) != 0)
                            n = (byte)(n | (1 << j));
                        j = j + 1;
                        if (j >= 8)
                        {
                            if (acnt < binaryData.Length)
                            {
                                binaryData[acnt] = n;
                                acnt++;
                            }
                            n = 0;
                            j = 0;
                        }
                    }
                }
            }
            // one more byte
            if (j > 0 && acnt < binaryData.Length)
            {
                // Leftover bits become one extra byte, so decoding can return more bytes than were
                // encoded: "Z8" decodes to 0xFF followed by 0x00.
                binaryData[acnt] = n;
                acnt++;
            }
            if (acnt > binaryData.Length) acnt = binaryData.Length;
            byte[] res = new byte[acnt];
            Array.Copy(binaryData, res, acnt);
            return res;
        }
    }

    /// <summary>
    /// Holds the type, description and physical address of a network interface.
    /// </summary>
    public class MacAddressInfo
    {
        public NetworkInterfaceType type;
        public string description;
        public byte[] physicalAddress;

        /// <summary>
        /// Reads the first 12 characters as six hex pairs with no separators. A null or shorter
        /// string gives six zero bytes, and a non-hex pair makes int.Parse throw a FormatException.
        /// </summary>
        static public byte[] MacStringToBytes(string macString)
        {
            byte[] buf = new byte[6];
            if ((macString != null) && (macString.Length >= 12))
            {
                for (int i = 0; i < 6; i++)
                {
                    string sub = macString.Substring(i * 2, 2);
                    buf[i] = (byte)(int.Parse(sub, System.Globalization.NumberStyles.HexNumber));
                }
            }
            return buf;
        }

        public MacAddressInfo()
        {
            type = NetworkInterfaceType.Unknown;
            description = "";
            physicalAddress = new byte[0];
        }

        public MacAddressInfo(NetworkInterface adapter)
        {
            // Copies the adapter's type, description and raw address bytes at construction time.
            byte[] buf = adapter.GetPhysicalAddress().GetAddressBytes();
            type = adapter.NetworkInterfaceType;
            description = adapter.Description;
            physicalAddress = buf;
        }
    }
}
