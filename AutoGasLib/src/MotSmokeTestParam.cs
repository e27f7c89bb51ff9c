using System;

namespace AutoGasLib
{

    // Mot SMOKE Parameter
    //
    // Length: 16 bytes
    //
    //    0 - Test Type
    //        0 - OP/EU non-turbo charged (NTE), smoke
    //        1 - OP/EU turbo charged (TE), smoke
    //        2 - OP/EU FastPass not smoke
    //        3 - OP/EU RPC1 not smoke
    //        4 - OP/EU RPC2 not smoke
    //        5 - TW TE3, smoke "F"
    //        6 - TW TE4, smoke "G"
    //        7 - TW NTE5, smoke "D"
    //        8 - TW NTE6, smoke "E"
    //        9 - BR NTE5, smoke
    //        10 - BR TE6, smoke
    //    1 - Minimum Temperature required for OpModeControl on (T*0.1)
    //    2,3 - NTE limit
    //    4,5 - TE limit
    //    6,7 - FastPass limit
    //    8,9 - RPC1 limit
    //    10,11 - RPC2 limit
    //    12,13 - CO2 MAX limit
    //    14,15 - CO2 MIN limit
    //

    public class MotSmokeTestParam
    {
        public byte testType;
        public byte temperatureLimit;
        public float limitNonTurbo;
        public float limitTurbo;
        public float limitFastPass;
        public float limitRpc1;
        public float limitRpc2;
        public float limitRcp3;
        public float limitRcp4;

        public MotSmokeTestParam()
        {
            Clear();
        }

        public void Clear()
        {
            testType = 0;
            temperatureLimit = 0;
            limitNonTurbo = 0.0f;
            limitTurbo = 0.0f;
            limitFastPass = 0.0f;
            limitRpc1 = 0.0f;
            limitRpc2 = 0.0f;
            limitRcp3 = 0.0f;
            limitRcp4 = 0.0f;
        }

        public bool Parse(MotSmokePacket packet)
        {
            // Clearing first means a rejected packet leaves every setting at zero, not values from
            // an earlier packet.
            Clear();
            // The reads below go up to index 15, so a shorter packet must be rejected before any
            // byte is read.
            if(packet.data.Length < 16)
            {
                return false;
            }
            byte[] d = packet.data.dataBytes;
            testType = d[0];
            // Kept raw; by the layout above it is the temperature in steps of 0.1.
            temperatureLimit = d[1];
            limitNonTurbo = Misc.bytes_to_intfloat(d, 2, 100.0f);
            limitTurbo = Misc.bytes_to_intfloat(d, 4, 100.0f);
            limitFastPass = Misc.bytes_to_intfloat(d, 6, 100.0f);
            limitRpc1 = Misc.bytes_to_intfloat(d, 8, 100.0f);
            limitRpc2 = Misc.bytes_to_intfloat(d, 10, 100.0f);
            // limitRcp3 and limitRcp4 take bytes 12,13 and 14,15, which the layout above lists as
            // the CO2 MAX and MIN limits.
            limitRcp3 = Misc.bytes_to_intfloat(d, 12, 100.0f);
            limitRcp4 = Misc.bytes_to_intfloat(d, 14, 100.0f);
            return true;
        }

    }
}
