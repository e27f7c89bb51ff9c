/*
 * Holds a test meter's serial, model and smoke serial, and moves them to and from an EndianStream
 * in a fixed order that Read and Write must share.
 */
using System;

namespace AutoGasLib
{
    public class GasTestMeter
    {
        // general meter properties
        public UInt32 meterSerial = 0;
        public UInt32 smokeSerial = 0;
        public DEV_MODELTYPE meterModel = DEV_MODELTYPE.UNKNOWN;
        public string meterVersion = "v0.00";

        public GasTestMeter()
        {
            Clear();
        }

        public void Clear()
        {
            meterSerial = 0;
            meterModel = DEV_MODELTYPE.UNKNOWN;
            meterVersion = "v0.00";
            smokeSerial = 0;
        }

        public bool Write(EndianStream stream)
        {
            stream.WriteUInt32(meterSerial);
            stream.WriteByte((byte)meterModel);
            stream.WriteUInt32(smokeSerial);
            return true;
        }

        /// <summary>
        /// Reads the fields back in the same order Write emits them; meterVersion is not in the
        /// stream, so it keeps its current value.
        /// </summary>
        public bool Read(EndianStream stream)
        {
            meterSerial = stream.ReadUInt32();
            meterModel = (DEV_MODELTYPE)stream.ReadByte();
            smokeSerial = stream.ReadUInt32();
            return true;
        }
    }
}
