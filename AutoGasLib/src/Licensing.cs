using System;

namespace AutoGasLib
{
    /// <summary>
    /// A device licence read from its activation code. The code is Base32 text of nine bytes:
    /// the licence type, the device serial number (4 bytes, little-endian), the expiry year since
    /// 2000 and month (both 0 for a licence that never expires) and the CRC16 of the text of the
    /// first seven bytes. Codes are issued by the maker; this class only reads and checks them.
    /// </summary>
    public class Licensing
    {
        /// <summary>
        /// Stored run dates before this year are taken as never written.
        /// </summary>
        public const int MIN_YEAR = 2020;

        private const int CODE_LENGTH = 9;

        public bool IsValid;
        public LicenseType Type;
        public int SerialNo;
        public bool CanExpire;
        public DateTime Expiry;

        /// <summary>
        /// Always gives an object; IsValid says whether the code was well formed and its check
        /// matched.
        /// </summary>
        public static Licensing FromActivationCode(string activationCode)
        {
            Licensing lic = new Licensing();
            byte[] data = Base32.Decode(activationCode ?? "");
            if (data.Length < CODE_LENGTH)
                return lic;
            string payload = BitConverter.ToString(data, 0, 7);
            if (Config.CalcCrc16(payload) != BitConverter.ToInt16(data, 7))
                return lic;
            lic.Type = (LicenseType)data[0];
            lic.SerialNo = BitConverter.ToInt32(data, 1);
            lic.CanExpire = data[5] != 0 || data[6] != 0;
            if (lic.CanExpire)
            {
                if (data[6] < 1 || data[6] > 12)
                    return lic;
                // Valid to the end of the expiry month.
                lic.Expiry = new DateTime(2000 + data[5], data[6], 1).AddMonths(1).AddDays(-1);
            }
            lic.IsValid = true;
            return lic;
        }

        public static LicenseItems GetRegisteredDevices()
        {
            LicenseItems list = new LicenseItems();
            int count = LicenseRegistry.ReadCount();
            if (count < 0)
                count = 0;
            list.items = new LicenseItem[count];
            for (int i = 0; i < count; i++)
            {
                string code = LicenseRegistry.ReadActivationCode(i) ?? "";
                list.items[i].activationCode = code;
                list.items[i].serialNo = FromActivationCode(code).SerialNo;
            }
            list.count = count;
            return list;
        }

        /// <summary>
        /// True when a stored code is valid for this software and serial number and has not
        /// expired; a clock set back past the last run date counts as expired.
        /// </summary>
        public static bool IsDeviceRegistered(string serialNo)
        {
            int n;
            return int.TryParse(serialNo, out n) && IsDeviceRegistered(n);
        }

        public static bool IsDeviceRegistered(int serialNo)
        {
            LicenseItems list = GetRegisteredDevices();
            for (int i = 0; i < list.count; i++)
            {
                Licensing lic = FromActivationCode(list.items[i].activationCode);
                if (!lic.IsValid || lic.SerialNo != serialNo || lic.Type != LicenseType.GAS_ANALYSER_SOFTWARE)
                    continue;
                if (!lic.CanExpire)
                    return true;
                if (LicenseRegistry.WriteLastRunDate(DateTime.Today) == 1 && DateTime.Today <= lic.Expiry)
                    return true;
            }
            return false;
        }
    }
}
