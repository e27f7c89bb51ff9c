/*
 * Holds one smoke-meter message: a command byte, whose value Status reinterprets as a
 * MotSmokeStatus, and its data bytes.
 */
namespace AutoGasLib
{
    public class MotSmokeDataPacket
    {
        public MotSmokeCommand cmd;
        public byte[] dataBytes;

        public MotSmokeDataPacket()
        {
            cmd = MotSmokeCommand.UNDEFINED;
            dataBytes = null;
        }

        public MotSmokeDataPacket(MotSmokeCommand cmd, byte[] data)
        {
            this.cmd = cmd;
            this.dataBytes = data;
        }

        public MotSmokeStatus Status
        {
            get
            {
                return (MotSmokeStatus)this.cmd;
            }
        }

        public int Length
        {
            get
            {
                if (dataBytes == null)
                    return 0;

                return dataBytes.Length;
            }
        }

        /// <summary>
        /// XOR of the command, the data length cut to a byte, and every data byte. For cmd 0x01 and
        /// data 0x02, 0x03: 0x01^0x02 = 0x03, then ^0x02 = 0x01, then ^0x03 = 0x02.
        /// </summary>
        public byte CalculateCRC()
        {
            byte checksum = (byte)this.cmd;
            byte idx;
            byte length = (byte)(this.Length);
            checksum = (byte)(checksum ^ length);
            for (idx = 0; idx < this.Length; idx++)
            {
                checksum = (byte)(checksum ^ dataBytes[idx]);
            }

            return checksum;
        }
    }
}
