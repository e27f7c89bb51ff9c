using System;
using System.Text;

namespace AutoGasApp
{
    /// <summary>
    /// Outcome of a calibration token check (frmCalib.GasCalibration.cs).
    /// </summary>
    public enum calib_token_error_t
    {
        NO_ERROR = 0,
        INVALID_DIR,
        UTC_CREATED,
        UTC_EXPIRY,
        SERIAL_MISMATCH,
        NOT_A_TOKEN,
    }

    /// <summary>
    /// The fields of a decrypted calibration token: its version, the UTC window in which it is
    /// valid and the gas and smoke serial numbers it covers ("*", a number, or "from-to", comma
    /// separated).
    /// </summary>
    public class CalibToken
    {
        public string version;
        public DateTime utc_created;
        public DateTime utc_expiry;
        public string gas_serial;
        public string smoke_serial;
    }

    /// <summary>
    /// XXTEA (Corrected Block TEA, Wheeler and Needham 1998) decryption of Base64 text with a
    /// text key. The key is taken as UTF-8 bytes, cut or zero-padded to 128 bits; the plain text
    /// is UTF-8 with any trailing zero padding removed.
    /// </summary>
    public static class XXTea
    {
        private const uint DELTA = 0x9E3779B9;

        public static string Decrypt(string data, string key)
        {
            if (data == null)
                throw new ArgumentNullException("data");
            if (key == null)
                throw new ArgumentNullException("key");

            byte[] cipher = Convert.FromBase64String(data.Trim());
            if (cipher.Length < 8 || (cipher.Length % 4) != 0)
                throw new ArgumentException("Data is not an XXTEA block.");

            byte[] keyBytes = new byte[16];
            byte[] rawKey = Encoding.UTF8.GetBytes(key);
            Array.Copy(rawKey, keyBytes, Math.Min(rawKey.Length, keyBytes.Length));

            uint[] v = ToUInt32Array(cipher);
            uint[] k = ToUInt32Array(keyBytes);
            DecryptBlock(v, k);

            byte[] plain = new byte[v.Length * 4];
            Buffer.BlockCopy(v, 0, plain, 0, plain.Length);
            return Encoding.UTF8.GetString(plain).TrimEnd('\0');
        }

        private static uint[] ToUInt32Array(byte[] bytes)
        {
            uint[] result = new uint[bytes.Length / 4];
            for (int i = 0; i < result.Length; i++)
                result[i] = BitConverter.ToUInt32(bytes, i * 4);
            return result;
        }

        private static uint MX(uint sum, uint y, uint z, int p, uint e, uint[] k)
        {
            return (((z >> 5) ^ (y << 2)) + ((y >> 3) ^ (z << 4))) ^ ((sum ^ y) + (k[(p & 3) ^ e] ^ z));
        }

        private static void DecryptBlock(uint[] v, uint[] k)
        {
            int n = v.Length;
            uint rounds = (uint)(6 + 52 / n);
            uint sum = unchecked(rounds * DELTA);
            uint y = v[0];
            uint z;
            unchecked
            {
                while (rounds-- > 0)
                {
                    uint e = (sum >> 2) & 3;
                    int p;
                    for (p = n - 1; p > 0; p--)
                    {
                        z = v[p - 1];
                        y = v[p] -= MX(sum, y, z, p, e, k);
                    }
                    z = v[n - 1];
                    y = v[0] -= MX(sum, y, z, 0, e, k);
                    sum -= DELTA;
                }
            }
        }
    }
}
