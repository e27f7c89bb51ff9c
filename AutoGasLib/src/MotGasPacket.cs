namespace AutoGasLib
{
    /// <summary>
    /// Frame layout: [total length][cmd][data...][checksum low][checksum high]. The length byte
    /// counts every byte, including itself and the checksum.
    /// </summary>
    public class MotGasPacket
    {
        public MotGasCommand cmd;
        public byte[] data;

        public MotGasPacket()
        {
            cmd = MotGasCommand.UNDEFINED;
            data = null;
        }
        public MotGasPacket(MotGasCommand cmd, byte[] data)
        {
            this.cmd = cmd;
            this.data = data;
        }

        public byte[] ToBytes()
        {
            int length;
            if (this.data == null)
                length = 0;
            else
            {
                length = data.Length;
                // Data is capped at 251 bytes so the total of 255 still fits in the one-byte
                // length field.
                if (length > 251)
                    length = 251;
            }

            //
            // Create byte array
            //
            int index;
            byte[] buffer = new byte[length + 4];
            index = 0;
            buffer[index++] = (byte)buffer.Length;
            buffer[index++] = (byte)this.cmd;

            //
            // Copy data bytes
            //
            int i;
            for (i = 0; i < length; i++)
                buffer[index++] = data[i];

            //
            // append the checksum
            //
            int checksum = CalcChecksum(buffer, index);
            // The checksum is the 16-bit little-endian sum of the length, command and data bytes.
            buffer[index++] = (byte)(checksum & 0xff);
            buffer[index++] = (byte)((checksum >> 8) & 0xff);

            return buffer;
        }

        public static MotGasPacket Parse(byte[] buffer)
        {
            //
            // At this point we know we have 2 or more bytes in the buffer,
            // so it's safe to read the first 2 bytes
            //
            MotGasPacket packet = null;
            if (buffer != null && buffer.Length >= 4)
            {
                int len = buffer[0];
                int cmd = buffer[1];
                // Only the first len bytes are used and any trailing bytes are ignored. This
                // matters because the listener passes in its whole 512-byte buffer.
                if (len >= 4 && buffer.Length >= len)
                {
                    // First byte is length. We assume receipt of a single message will be atomic,
                    // so receiving a length byte that requires more than the number of bytes in the
                    // received buffer is an error.

                    // Calculate length of data bytes
                    // deduct 2 bytes for header and two bytes for CRC
                    int dataLength = len - 4;

                    int given_crc = (ushort)(buffer[len - 2] | (buffer[len - 1] << 8));
                    // A checksum mismatch leaves packet null.
                    if (given_crc == CalcChecksum(buffer, len - 2))
                    {
                        MotGasPacket newPacket = null;

                        byte[] b = new byte[dataLength];
                        for (int i = 0; i < dataLength; i++)
                            b[i] = buffer[i + 2];

                        newPacket = new MotGasPacket();
                        newPacket.data = b;
                        newPacket.cmd = (MotGasCommand)cmd;
                        packet = newPacket;
                    }
                }
            }

            return packet;
        }
        /// <summary>
        /// A plain byte sum held in an int. Returns 0 if length exceeds the buffer. For the test
        /// frame below: 10+1+9+8+7+6+5+4 = 50.
        /// </summary>
        public static int CalcChecksum(byte[] buffer, int length)
        {
            if (buffer.Length < length)
                return 0;

            int checksum = 0;
            for (int i = 0; i < length; i++)
            {
                checksum = checksum + buffer[i];
            }
            return checksum;
        }

        /// <summary>
        /// Builds a 10-byte frame with command 1 and four data bytes. Its checksum is 50, stored as
        /// 0x32, 0x00.
        /// </summary>
        public static MotGasPacket DevTestPacket()
        {
            byte[] b = { 10, 1, 9, 8, 7, 6, 5, 4, 0, 0 };
            int checksum = MotGasPacket.CalcChecksum(b, 8);
            b[8] = (byte)(checksum & 0xff);
            b[9] = (byte)((checksum >> 8) & 0xff);

            // parse it as a real packet
            MotGasPacket packet = MotGasPacket.Parse(b);

            byte[] data = packet.ToBytes();

            return packet;
        }
    }
}
