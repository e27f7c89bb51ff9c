/*
 * Static helpers used across the library. They cover little-endian byte and integer packing with
 * fixed-point scaling, fixed-width Windows-1252 string padding, and lenient string-to-number
 * parsing that falls back to a default. They also provide a 14-character day-first timestamp
 * format with its parser, and message boxes shown through the Visual Basic Interaction API.
 */
using Microsoft.VisualBasic;
using System;
using System.Windows.Forms;

namespace AutoGasLib
{
    public class Misc
    {
        /// <summary>
        /// byte1 is the low byte and byte2 the high byte: 0x34, 0x12 gives 52 + 18*256 = 4660. Sums
        /// above 32767 do not fit a short. With unchecked arithmetic they wrap negative (0xFF, 0xFF
        /// gives -1); only with overflow checking on does the catch return -1234.
        /// </summary>
        public static short BytesToInt(byte byte1, byte byte2)
        {
            int result = (int)byte1;
            int tempval = (int)byte2;
            try
            {
                result = result + (tempval * 256);
                short fish = (short)result;
                return fish;
            }
            catch
            {
                return -1234;
            }
        }

        /// <summary>
        /// Fixed-point encoding: the value is scaled, then truncated toward zero. So 1.5 with
        /// resolution 1000 gives 1500, and 2.7 with resolution 1 gives 2.
        /// </summary>
        public static short floatToWord(float f, int resolution)
        {
            f = f * resolution;
            short res = (short)f;
            return res;
        }

        /// <summary>
        /// Reads a little-endian unsigned 16-bit value at index and divides it by scale: bytes
        /// 0x10, 0x01 give 272, or 27.2 with scale 10. Returns 0 if the second byte lies past the
        /// end; a scale of 0 leaves the raw value.
        /// </summary>
        public static float bytes_to_intfloat(byte[] buffer, int index, float scale)
        {
            if ((index + 1) >= buffer.Length)
                return 0;

            float f = (float)((buffer[index] | (buffer[index + 1] << 8)));
            if (scale != 0)
                f = f / scale;
            return f;
        }

        /// <summary>
        /// byteNo counts from the least significant byte: for 0x12345678, byteNo 2 shifts twice to
        /// 0x1234 and returns 0x34. Any byteNo above 3 is reset to 0, and zero or negative values
        /// return the low byte.
        /// </summary>
        public static byte ulongtobyte(uint x, int byteNo)
        {
            while (byteNo > 3)
                byteNo = 0;
            while (byteNo > 0)
            {
                x >>= 8;
                --byteNo;
            }

            return (byte)(x & 0xff);
        }

        public static byte uinttobyte(ushort x, int byteNo)
        {
            return Misc.ulongtobyte(x, byteNo);
        }

        /// <summary>
        /// Always returns exactly maxLength bytes. Longer text is cut off with no terminator, and
        /// shorter text is filled with padchar, so "AB" with length 4 and pad 0 gives 41 42 00 00.
        /// </summary>
        public static byte[] padString(string txt, int maxLength, byte padchar)
        {
            byte[] bytes = new byte[maxLength];
            byte[] txt_bytes = System.Text.Encoding.GetEncoding(1252).GetBytes(txt);
            for (int i = 0; i < bytes.Length; i++)
            {
                if (i < txt_bytes.Length)
                    bytes[i] = txt_bytes[i];
                else
                    bytes[i] = padchar;
            }

            return bytes;
        }

        public static Int32 StrToInt(string str)
        {
            return StrToInt(str, 0);
        }

        /// <summary>
        /// Null, empty and unparsable strings, including values outside the Int32 range, all yield
        /// defaultValue instead of throwing. Parsing follows the current culture.
        /// </summary>
        public static Int32 StrToInt(string str, Int32 defaultValue)
        {
            if (str == null)
                return defaultValue;
            if (str.Length == 0)
                return defaultValue;

            try
            {
                return Convert.ToInt32(str);
            }
            catch
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// Same fallback rules as StrToInt; the decimal separator it accepts depends on the current
        /// culture.
        /// </summary>
        public static float StrToSingle(string str, float defaultValue = 0)
        {
            if (str == null)
                return defaultValue;
            if (str.Length == 0)
                return defaultValue;

            try
            {
                return Convert.ToSingle(str);
            }
            catch
            {
                return defaultValue;
            }
        }

        /// <summary>
        /// Produces day, month, four-digit year, hour, minute and second with no separators, 14
        /// characters in all. This is the layout StrToDateTime reads back.
        /// </summary>
        public static string DateTimeToStr(DateTime d)
        {
            return Strings.Format(d.Day, "00") +
                Strings.Format(d.Month, "00") +
                Strings.Format(d.Year, "0000") +
                Strings.Format(d.Hour, "00") +
                Strings.Format(d.Minute, "00") +
                Strings.Format(d.Second, "00");
        }

        /// <summary>
        /// d is assigned only when all six fields parse and form a real date. A length other than
        /// 14, a non-numeric field or an impossible value such as month 13 returns false and leaves
        /// d unchanged.
        /// </summary>
        public static bool StrToDateTime(ref DateTime d, string DateString)
        {
            if (DateString.Length == 14)
            {
                int iDay, iMonth, iYear, iHour, iMin, iSec;

                try
                {
                    iDay = Convert.ToInt32(DateString.Substring(0, 2));
                    iMonth = Convert.ToInt32(DateString.Substring(2, 2));
                    iYear = Convert.ToInt32(DateString.Substring(4, 4));
                    iHour = Convert.ToInt32(DateString.Substring(8, 2));
                    iMin = Convert.ToInt32(DateString.Substring(10, 2));
                    iSec = Convert.ToInt32(DateString.Substring(12, 2));
                }
                catch
                {
                    return false;
                }

                try
                {
                    d = new DateTime(iYear, iMonth, iDay, iHour, iMin, iSec);
                }
                catch
                {
                    return false;
                }

                return true;
            }
            return false;
        }

        public static void LogError(string Title, string Msg)
        {
        }

        public static void LogError(string Title, string Msg, string Param)
        {
        }

        public static void DisplayErrorMsg(string msg)
        {
            Interaction.MsgBox(msg, MsgBoxStyle.Critical, null);
        }

        public static void DisplayErrorMsg(string msg, Exception ex)
        {
            Interaction.MsgBox(msg + "\r\n\r\n" + ex.Message, MsgBoxStyle.Critical, null);
        }

        public static void DisplayInfoMsg(string msg)
        {
            Interaction.MsgBox(msg, MsgBoxStyle.Information, null);
        }

        public static void DisplayErrorMsg(string msg, Int32 errorCode)
        {
            Misc.DisplayErrorMsg(msg + "\r\nError code: " + errorCode.ToString());
        }

        public static MsgBoxResult MsgBox(string Prompt, MsgBoxStyle Buttons, string Title)
        {
            return Interaction.MsgBox(Prompt, Buttons, Title);
        }

        /// <summary>
        /// The caption comes from Config.GetApplicationName rather than from the caller.
        /// </summary>
        public static MsgBoxResult MsgBox(string Prompt, MsgBoxStyle Buttons)
        {
            return Interaction.MsgBox(Prompt, Buttons, Config.GetApplicationName());
        }

        public static MsgBoxResult MsgBox(string prompt)
        {
            return Misc.MsgBox(prompt, MsgBoxStyle.OkOnly);
        }

        /// <summary>
        /// A trailing backslash is added if missing, so callers can append a file name directly. An
        /// empty StartupPath is returned as it is.
        /// </summary>
        public static string ApplicationRootPath()
        {
            string path = Application.StartupPath;
            if (path.Length > 0 && path.Substring(path.Length - 1, 1) != "\\")
                path += "\\";
            return path;
        }
    }
}
