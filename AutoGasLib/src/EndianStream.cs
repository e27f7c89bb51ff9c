/*
 * Reads and writes primitive values through one underlying stream, converting between host byte
 * order and the order held in mEndian. Every typed read or write goes through readChar or
 * writeChar one byte at a time, so the wrap-to-start and growth rules and the mBytesRead counter
 * apply to all of them. mBytesRead is shared state: each byte moved increments it, setting
 * Position resets it, StepBack lowers it, and the parameterless ReadString uses it to bound how
 * far it reads. Multi-byte values go through BitConverter in host order and are reversed for
 * BIG_ENDIAN, which yields big-endian bytes on a little-endian host.
 */
using System;
using System.IO;
using System.Text;

namespace AutoGasLib
{
    /// <summary>
    /// Wraps a stream and reads or writes bytes, integers, floats and fixed or zero-terminated
    /// strings in the chosen byte order. Reads and writes that reach the end of the stream wrap
    /// back to position 0 instead of failing; writes to the stream made for a missing file make it
    /// grow instead.
    /// </summary>
    public class EndianStream
    {
        /// <summary>
        /// Exclusive upper bound on how many bytes StepBack will move back; requests of this size
        /// or larger are ignored.
        /// </summary>
        private const long FIXED_MAX_STEPBACK = 100;

        /// <summary>
        /// The stream every read and write goes through; either the caller's stream or
        /// mStreamMemory.
        /// </summary>
        private Stream mStream;
        /// <summary>
        /// Set only when this class created the MemoryStream itself; Close closes only this one, so
        /// a stream passed to the Stream constructor stays open.
        /// </summary>
        private MemoryStream mStreamMemory;
        private ENDIANTYPE mEndian;
        /// <summary>
        /// Bytes read or written since construction or the last Position assignment, less any
        /// StepBack; wrapping to position 0 does not reset it, so it can differ from the stream
        /// position.
        /// </summary>
        private int mBytesRead;
        /// <summary>
        /// True only for the stream made for a missing file; it switches off the wrap-to-start in
        /// writeChar so writes at the end append and lengthen the MemoryStream.
        /// </summary>
        private bool mGrowable;

        /// <summary>
        /// The given stream is used from its current position; mGrowable stays false, so writes at
        /// its end wrap to 0.
        /// </summary>
        public EndianStream(Stream x, ENDIANTYPE endian)
        {

            mBytesRead = 0;
            mStream = x;
            mEndian = endian;

        }

        /// <summary>
        /// Read-only MemoryStream over the buffer; writeChar then skips the write, leaving the
        /// position where it was, but still counts the byte.
        /// </summary>
        public EndianStream(byte[] buffer, ENDIANTYPE endian)
        {
            mEndian = endian;
            LoadStreamFromBytes(buffer, false);
        }

        /// <summary>
        /// With writeable true, writes overwrite the buffer in place but cannot extend it, because
        /// a MemoryStream over a fixed array does not resize; writes at its end wrap to 0.
        /// </summary>
        public EndianStream(byte[] buffer, ENDIANTYPE endian, bool writeable)
        {
            mEndian = endian;
            LoadStreamFromBytes(buffer, writeable);
        }

        /// <summary>
        /// An existing file is read entirely into memory, so later writes never reach the file; a
        /// missing file gets an empty, growable MemoryStream.
        /// </summary>
        public EndianStream(string filename, ENDIANTYPE endian)
        {
            mEndian = endian;
            if (File.Exists(filename))
            {
                byte[] data;
                try
                {
                    data = File.ReadAllBytes(filename);
                }
                catch
                {
                    // If the file exists but cannot be read, a one-byte buffer is used so reads
                    // still have a byte to return.
                    data = new byte[1];
                }
                LoadStreamFromBytes(data, false);
            }
            else
            {
                mStreamMemory = new MemoryStream();
                mStream = mStreamMemory;
                mBytesRead = 0;
                mGrowable = true;
            }
        }

        /// <summary>
        /// Shared by the byte-array and file constructors; the counter is reset because the new
        /// stream starts at position 0.
        /// </summary>
        void LoadStreamFromBytes(byte[] buffer, bool writeable)
        {
            mStreamMemory = new MemoryStream(buffer, writeable);
            mStream = mStreamMemory;
            mBytesRead = 0;
        }

        /// <summary>
        /// Finalizer; runs Close, which releases only the MemoryStream owned by this object.
        /// </summary>
        ~EndianStream()
        {
            this.Close();
        }

        /// <summary>
        /// The alias members share values with the first two, so a test for BIG_ENDIAN also matches
        /// AVR32_ENDIAN, and likewise for the little-endian pair.
        /// </summary>
        public enum ENDIANTYPE
        {
            LITTLE_ENDIAN = 0,
            BIG_ENDIAN = 1,
            PC_ENDIAN = LITTLE_ENDIAN,
            AVR32_ENDIAN = BIG_ENDIAN
        }

        public void Close()
        {
            if (mStreamMemory != null)
            {
                // Any exception from closing is swallowed so Close never throws, including when
                // the finalizer calls it.
                try
                {
                    mStreamMemory.Close();
                }
                catch
                {
                }
            }
        }
        
        /// <summary>
        /// Wraps to 0 both before a read that starts at the end and right after a read that lands
        /// on the end, so for a non-empty stream the position never rests at Length. Example:
        /// length 3, position 2 returns the last byte and leaves the position at 0. On an empty
        /// stream ReadByte returns -1, which becomes 0.
        /// </summary>
        private byte readChar()
        {
            if (mStream.Position == mStream.Length)
            {
                mStream.Position = 0;
            }
            int result = mStream.ReadByte();

            // Counted even when the read returned -1 on an empty stream.
            mBytesRead++;

            if (mStream.Position >= mStream.Length)
            {
                mStream.Position = 0;
            }
            if (result < 0)
                result = 0;
            return (byte)result;
        }

        /// <summary>
        /// Writes one byte and always returns 1. On a non-growable stream the position wraps to 0
        /// at the end, so writing past the last byte overwrites from the start; on the growable
        /// stream writes at the end append.
        /// </summary>
        private byte writeChar(byte newbyte)
        {
            if (!mGrowable && mStream.Position == mStream.Length)
            {
                mStream.Position = 0;
            }
            // A read-only stream drops the byte without moving the position, yet mBytesRead below
            // still counts it.
            if (mStream.CanWrite)
            {
                mStream.WriteByte(newbyte);
            }
            mBytesRead++;

            if (!mGrowable && mStream.Position >= mStream.Length)
            {
                mStream.Position = 0;
            }

            return 1;
        }

        /// <summary>
        /// Fills buffer from offset up to index length, one byte at a time; the bound is length
        /// itself, and each caller passes offset 0, so exactly length bytes are read. Returns
        /// length.
        /// </summary>
        private int readChars(byte[] buffer, int offset, int length)
        {
            for (; offset < length; offset++)
            {
                buffer[offset] = readChar();
            }
            return length;
        }
        /// <summary>
        /// Writes length bytes starting at buffer[offset], each through writeChar, and returns
        /// length whatever the stream accepted.
        /// </summary>
        private int writeChars(byte[] buffer, int offset, int length)
        {
            for (int i = 0; i < length; i++)
            {
                writeChar(buffer[offset + i]);
            }
            return length;
        }

        public byte ReadByte()
        {
            return readChar();
        }
        /// <summary>
        /// Any nonzero byte reads as true.
        /// </summary>
        public bool ReadBool()
        {
            byte data = readChar();
            if (data > 0)
                return true;
            return false;
        }
        public byte WriteByte(byte newByte)
        {
            return writeChar(newByte);
        }
        /// <summary>
        /// One byte: 1 for true, 0 for false.
        /// </summary>
        public byte WriteBool(bool newdata)
        {
            if (newdata)
                return writeChar(1);
            return writeChar(0);
        }

        /// <summary>
        /// Always returns exactly length bytes, wrapping as readChar does when the stream is
        /// shorter.
        /// </summary>
        public byte[] Read(int length)
        {
            byte[] data = new byte[length];
            readChars(data, 0, length);

            return data;
        }

        public int Write(byte[] bytes, int length)
        {
            return Write(bytes, 0, length);
        }

        /// <summary>
        /// Null input returns -1 without writing; otherwise the result is length.
        /// </summary>
        public int Write(byte[] bytes, int index, int length)
        {
            if (bytes == null)
            {
                return -1;
            }
            return writeChars(bytes, index, length);
        }

        /// <summary>
        /// Two bytes in stream order; for BIG_ENDIAN they are reversed before BitConverter reads
        /// them in host order. Example on a little-endian host: stream bytes 01 02 give 258 in
        /// BIG_ENDIAN and 513 in LITTLE_ENDIAN.
        /// </summary>
        public short ReadInt16()
        {
            byte[] retVal = new byte[2];
            readChars(retVal, 0, 2);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return BitConverter.ToInt16(retVal, 0);
        }
        public short ReadShort() { return ReadInt16(); }

        public ushort ReadUShort()
        {
            return ReadUInt16();
        }

        public int WriteInt16(Int16 data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 2);
        }


        public ushort ReadUInt16()
        {
            byte[] retVal = new byte[2];
            readChars(retVal, 0, 2);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return BitConverter.ToUInt16(retVal, 0);
        }

        public int WriteUInt16(UInt16 data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 2);
        }

        /// <summary>
        /// Three bytes fill the low three bytes of a four-byte buffer and the top byte stays 0, so
        /// the value is never sign-extended: FF FF FF gives 16777215, not -1. For BIG_ENDIAN the
        /// first byte read goes into the highest of the three.
        /// </summary>
        public int ReadInt24()
        {
            byte[] retVal = new byte[4];
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
            {
                retVal[3] = 0;
                retVal[2] = readChar();
                retVal[1] = readChar();
                retVal[0] = readChar();
            }
            else
            {
                retVal[0] = readChar();
                retVal[1] = readChar();
                retVal[2] = readChar();
                retVal[3] = 0;
            }

            return BitConverter.ToInt32(retVal, 0);
        }

        /// <summary>
        /// Keeps only the low three bytes of data and drops the top byte. Example on a
        /// little-endian host: 0x01020304 is written as 04 03 02 in LITTLE_ENDIAN and 02 03 04 in
        /// BIG_ENDIAN.
        /// </summary>
        public int WriteInt24(int data)
        {
            byte[] retVal = BitConverter.GetBytes(data), outVal;
            outVal = new byte[3];
            outVal[0] = retVal[0];
            outVal[1] = retVal[1];
            outVal[2] = retVal[2];
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(outVal);

            return writeChars(outVal, 0, 3);
        }

        /// <summary>
        /// Same byte placement as ReadInt24, read as unsigned, so the result stays within 0 to
        /// 16777215.
        /// </summary>
        public uint ReadUInt24()
        {
            byte[] retVal = new byte[4];
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
            {
                retVal[3] = 0;
                retVal[2] = readChar();
                retVal[1] = readChar();
                retVal[0] = readChar();
            }
            else
            {
                retVal[0] = readChar();
                retVal[1] = readChar();
                retVal[2] = readChar();
                retVal[3] = 0;
            }

            return BitConverter.ToUInt32(retVal, 0);
        }

        /// <summary>
        /// Same as WriteInt24: the high byte of data is discarded.
        /// </summary>
        public int WriteUInt24(uint data)
        {
            byte[] retVal = BitConverter.GetBytes(data), outVal;
            outVal = new byte[3];
            outVal[0] = retVal[0];
            outVal[1] = retVal[1];
            outVal[2] = retVal[2];
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(outVal);

            return writeChars(outVal, 0, 3);
        }

        public int ReadInt32()
        {
            byte[] retval = new byte[4];
            readChars(retval, 0, 4);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retval);

            return BitConverter.ToInt32(retval, 0);
        }

        public int WriteInt32(Int32 data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 4);
        }


        public uint ReadUInt32()
        {
            byte[] retval = new byte[4];
            readChars(retval, 0, 4);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retval);

            return BitConverter.ToUInt32(retval, 0);
        }

        public int WriteUInt32(UInt32 data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 4);
        }

        public Int64 ReadInt64()
        {
            byte[] retval = new byte[8];
            readChars(retval, 0, 8);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retval);

            return BitConverter.ToInt64(retval, 0);
        }

        public int WriteInt64(Int64 data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 8);
        }


        public UInt64 ReadUInt64()
        {
            byte[] retval = new byte[8];
            readChars(retval, 0, 8);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retval);

            return BitConverter.ToUInt64(retval, 0);
        }

        public int WriteUInt64(UInt64 data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 8);
        }


        /// <summary>
        /// Float bytes are reordered exactly like integers, so a BIG_ENDIAN stream holds the IEEE
        /// 754 bytes most significant first.
        /// </summary>
        public Single ReadSingle()
        {
            byte[] retval = new byte[4];
            readChars(retval, 0, 4);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retval);

            return BitConverter.ToSingle(retval, 0);
        }
        public int WriteSingle(Single data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 4);
        }

        public Double ReadDouble()
        {
            byte[] retval = new byte[8];
            readChars(retval, 0, 8);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retval);

            return BitConverter.ToDouble(retval, 0);
        }

        public int WriteDouble(Double data)
        {
            byte[] retVal = BitConverter.GetBytes(data);
            if (mEndian == ENDIANTYPE.BIG_ENDIAN)
                Array.Reverse(retVal);

            return writeChars(retVal, 0, 8);
        }

        /// <summary>
        /// Always consumes the full length bytes so the position moves past the whole fixed field,
        /// then keeps only the bytes before the first zero, decodes them as code page 1252 and
        /// trims surrounding whitespace. Example: a 6-byte field holding "AB" followed by zero
        /// bytes returns "AB" and advances by 6.
        /// </summary>
        public string ReadString(int length)
        {
            byte[] data = new byte[length];
            data[0] = 0;

            readChars(data, 0, length);
            int count;

            // count ends at the first zero byte, or at length when there is none.
            for (count = 0; count < length; count++)
            {
                if (data[count] == 0)
                    break;
            }

            return Encoding.GetEncoding(1252).GetString(data, 0, count).Trim();
        }

        /// <summary>
        /// Reads a zero-terminated string of at most 250 bytes; the terminator is consumed but not
        /// returned, and reading also stops when the bytes left, estimated as Length minus
        /// BytesRead, run out.
        /// </summary>
        public string ReadString()
        {
            const int FIXED_SIZE = 250;
            byte[] buff = new byte[FIXED_SIZE];
            byte readb;
            int total = 0;
            // BytesRead counts from the last Position assignment, so this equals the bytes left
            // only when that count started at position 0.
            long remain = Length - BytesRead;

            while (remain > 0)
            {
                readb = ReadByte();
                buff[total] = readb;
                if (readb == 0)
                    break;
                total++;
                remain--;
                // At 250 bytes without a terminator the loop stops, leaving the rest of the string
                // for the next read.
                if (total >= FIXED_SIZE)
                    break;
            }
            if (total > 0 && buff[total - 1] == 0)
                total--;
            // An immediate terminator or no bytes left yields the empty string.
            if (total < 1)
                return "";

            return Encoding.GetEncoding(1252).GetString(buff, 0, total);
        }

        /// <summary>
        /// Writes a fixed-width field of exactly length bytes: the code page 1252 bytes of data,
        /// cut off at length or padded with zero bytes. Example: "AB" with length 4 writes 41 42 00
        /// 00.
        /// </summary>
        public int WriteString(string data, int length)
        {
            if (data == null)
                data = "";

            byte[] tmp = Encoding.GetEncoding(1252).GetBytes(data);
            byte[] newdata = new byte[length];

            int realln = tmp.Length;
            if (realln > length)
                realln = length;

            Array.Copy(tmp, newdata, realln);
            return writeChars(newdata, 0, length);
        }

        /// <summary>
        /// Puts the high byte first and the low byte second, then lets BitConverter read them in
        /// host order, so on a little-endian host the bytes swap: 0x1234 becomes 0x3412. mEndian
        /// plays no part.
        /// </summary>
        public static UInt16 Swap(UInt16 data)
        {
            byte[] number;
            number = new byte[2];
            number[0] = (byte)((data & 0xFF00) >> 8);
            number[1] = (byte)(data & 0x00FF);
            return BitConverter.ToUInt16(number, 0);
        }

        public long Length
        {
            get
            {
                return mStream.Length;
            }
        }

        public int BytesRead
        {
            get
            {
                return mBytesRead;
            }
        }

        public long Position
        {
            get
            {
                return mStream.Position;
            }
            set
            {
                // A negative value leaves the position unchanged, but mBytesRead is reset to 0
                // either way.
                if (value >= 0)
                    mStream.Position = value;
                mBytesRead = 0;
            }
        }

        /// <summary>
        /// Moves back count bytes only when 0 &lt; count &lt; 100, clamping at position 0, lowers
        /// mBytesRead by the distance actually moved without going below 0, and returns the
        /// resulting position. Example: at position 5, StepBack(8) moves to 0 and lowers mBytesRead
        /// by 5.
        /// </summary>
        public long StepBack(long count)
        {
            if (count > 0 && count < FIXED_MAX_STEPBACK)
            {
                long actual;
                if (mStream.Position - count >= 0)
                {
                    mStream.Position -= count;
                    actual = count;
                }
                else
                {
                    actual = mStream.Position;
                    mStream.Position = 0;
                }
                if (mBytesRead >= actual)
                    mBytesRead -= (int)actual;
                else
                    mBytesRead = 0;
            }
            return mStream.Position;
        }

        public ENDIANTYPE Endian
        {
            get
            {
                return mEndian;
            }
            // Changing the order affects only later reads and writes; bytes already moved are not
            // converted.
            set
            {
                mEndian = value;
            }
        }
    }
}
