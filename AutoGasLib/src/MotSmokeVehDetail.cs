/*
 * Decodes a vehicle-detail payload made of consecutive records, each a type byte, a length byte
 * and that many text bytes. MotSmokeVehDetail.Parse walks the records and hands each recognised
 * type to its own MotSmokeVehDetailRec. That record turns the bytes into an upper-case, trimmed
 * Windows-1252 string.
 */
using System;
using System.Text;

namespace AutoGasLib
{
    public class MotSmokeVehDetailRec
    {
        public MotSmokeVehDetailRecType type;
        public string val;

        public MotSmokeVehDetailRec(MotSmokeVehDetailRecType type)
        {
            this.type = type;
            val = "";
        }

        /// <summary>
        /// Copies up to length bytes starting at index, stopping early at the end of data. Zero
        /// bytes become spaces and are then trimmed, so 'a','b',0,0 becomes "AB". Reading no bytes
        /// leaves val empty.
        /// </summary>
        public void Parse(byte[] data, int index, int length)
        {
            byte[] b;
            int recvlen;
            val = "";

            recvlen = 0;
            b = new byte[length];
            while (length > 0)
            {
                //
                // Save the bytes in the output buffer,
                // processing the end of cstring character
                //
                if (recvlen < b.Length && index < data.Length)
                    b[recvlen++] = data[index++];
                length--;
            }

            if (recvlen > 0)
            {
                for (int i = 0; i < b.Length; i++)
                {
                    if (b[i] == 0)
                        b[i] = (byte)' ';
                }
                string txt = System.Text.Encoding.GetEncoding(1252).GetString(b, 0, recvlen);
                txt = txt.Trim().ToUpper();
                val = txt;
            }
        }
    }

    public class MotSmokeVehDetail
    {
        public MotSmokeVehDetailRec motTestNo;
        public MotSmokeVehDetailRec vrm;
        public MotSmokeVehDetailRec testerId;
        public MotSmokeVehDetailRec vin;
        public MotSmokeVehDetailRec vehicleMake;
        public MotSmokeVehDetailRec vehicleModel;
        public MotSmokeVehDetailRec engineSize;

        public MotSmokeVehDetail()
        {
            motTestNo = new MotSmokeVehDetailRec(MotSmokeVehDetailRecType.MOT_TESTNO);
            vrm = new MotSmokeVehDetailRec(MotSmokeVehDetailRecType.VRM);
            testerId = new MotSmokeVehDetailRec(MotSmokeVehDetailRecType.TESTID);
            vin = new MotSmokeVehDetailRec(MotSmokeVehDetailRecType.VIN);
            vehicleMake = new MotSmokeVehDetailRec(MotSmokeVehDetailRecType.MAKE);
            vehicleModel = new MotSmokeVehDetailRec(MotSmokeVehDetailRecType.MODEL);
            engineSize = new MotSmokeVehDetailRec(MotSmokeVehDetailRecType.ENGINESIZE);
        }

        /// <summary>
        /// Parse calls this first, so fields missing from a packet end up empty rather than keeping
        /// earlier values.
        /// </summary>
        public void Clear()
        {
            motTestNo.val = "";
            vrm.val = "";
            testerId.val = "";
            vin.val = "";
            vehicleMake.val = "";
            vehicleModel.val = "";
            engineSize.val = "";
        }

        /// <summary>
        /// Returns false when the payload is empty and true otherwise. The payload must be a whole
        /// sequence of records, because idx jumps over each header and value: records of lengths 3
        /// and 2 start at 0 and 5, and the walk ends at 9.
        /// </summary>
        public bool Parse(MotSmokePacket packet)
        {
            Clear();

            if (packet.data.Length == 0)
                return false;

            byte[] data = packet.data.dataBytes;

            int dataLen;
            int idx, index;
            idx = 0;

            do
            {
                byte type = data[idx];
                dataLen = data[idx + 1];
                index = idx + 2;

                // move to next value
                idx = idx + 2 + dataLen;

                // update a record
                MotSmokeVehDetailRec rec;
                // Unknown types are skipped using their length byte. A type seen twice keeps only
                // its last value, since rec.Parse resets val.
                switch ((MotSmokeVehDetailRecType)type)
                {
                    case MotSmokeVehDetailRecType.MOT_TESTNO:
                        rec = motTestNo;
                        break;
                    case MotSmokeVehDetailRecType.VRM:
                        rec = vrm;
                        break;
                    case MotSmokeVehDetailRecType.TESTID:
                        rec = testerId;
                        break;
                    case MotSmokeVehDetailRecType.VIN:
                        rec = vin;
                        break;
                    case MotSmokeVehDetailRecType.MAKE:
                        rec = vehicleMake;
                        break;
                    case MotSmokeVehDetailRecType.MODEL:
                        rec = vehicleModel;
                        break;
                    case MotSmokeVehDetailRecType.ENGINESIZE:
                        rec = engineSize;
                        break;
                    default:
                        rec = null;
                        break;
                }

                if (rec != null)
                {
                    // A length that runs past the end of data is cut short by the record's own
                    // bounds check.
                    rec.Parse(data, index, dataLen);
                }

            } while (idx < data.Length);

            return true;
        }
    }
}
