/*
 * Holds the settings of a gas test (unit choices, loading and sampling methods, prelude and
 * response times, and flags for which optional steps ran) and serializes them to an EndianStream.
 * Write and Read walk the same field sequence, so adding or reordering a field means changing both
 * together, or stored data is read out of step. The constructor calls Clear, so a new instance
 * starts from the same defaults that Clear restores.
 */
namespace AutoGasLib
{
    public class GasTestParam
    {
        public bool isValid = false;
        public UnitType units = UnitType.Metric;
        public OdometerUnit odometerUnit = OdometerUnit.KM;
        public SmokeUnit smokeUnit = SmokeUnit.Opacity;
        public GTMethodOfLoading loadingMethod = GTMethodOfLoading.TorqueStall;
        public GTMethodOfSampling samplingMethod = GTMethodOfSampling.Direct;
        public int preludeTimeInitIdle = 0;
        public int preludeTimeFastIdle = 0;
        public int responseTime = 0;
        public int originalVersion = 0;
        public bool performedInitIdle = false;
        public bool performed2ndFastIdle = false;
        public bool performedOilCheck = false;
        public bool isMining = false;

        public GasTestParam()
        {
            Clear();
        }

        public void Clear()
        {
            isValid = false;
            units = UnitType.Metric;
            odometerUnit = OdometerUnit.KM;
            smokeUnit = SmokeUnit.Opacity;
            loadingMethod = GTMethodOfLoading.TorqueStall;
            samplingMethod = GTMethodOfSampling.Direct;
            preludeTimeInitIdle = 0;
            preludeTimeFastIdle = 0;
            responseTime = 0;
            performedInitIdle = false;
            performed2ndFastIdle = false;
            performedOilCheck = false;
            isMining = false;
        }

        public bool Write(EndianStream stream)
        {
            stream.WriteBool(isValid);
            // Each enum is written as a single byte, so its values must fit in 0 to 255.
            stream.WriteByte((byte)units);
            stream.WriteByte((byte)odometerUnit);
            stream.WriteByte((byte)smokeUnit);
            stream.WriteByte((byte)loadingMethod);
            stream.WriteByte((byte)samplingMethod);
            stream.WriteInt32(preludeTimeInitIdle);
            stream.WriteInt32(preludeTimeFastIdle);
            stream.WriteInt32(responseTime);
            stream.WriteBool(performedInitIdle);
            stream.WriteBool(performed2ndFastIdle);
            stream.WriteBool(performedOilCheck);
            stream.WriteBool(isMining);
            return true;
        }

        public bool Read(EndianStream stream)
        {
            isValid = stream.ReadBool();
            // Enum bytes are cast back without a range check, so a byte with no matching member
            // still yields that numeric value.
            units = (UnitType)stream.ReadByte();
            odometerUnit = (OdometerUnit)stream.ReadByte();
            smokeUnit = (SmokeUnit)stream.ReadByte();
            loadingMethod = (GTMethodOfLoading)stream.ReadByte();
            samplingMethod = (GTMethodOfSampling)stream.ReadByte();
            preludeTimeInitIdle = stream.ReadInt32();
            preludeTimeFastIdle = stream.ReadInt32();
            responseTime = stream.ReadInt32();
            performedInitIdle = stream.ReadBool();
            performed2ndFastIdle = stream.ReadBool();
            performedOilCheck = stream.ReadBool();
            isMining = stream.ReadBool();
            // Both methods always return true, so callers cannot use the result to detect a short
            // or bad stream.
            return true;
        }
    }
}
