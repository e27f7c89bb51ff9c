/*
 * Keeps the verdicts of one test speed as GTResult values and stores each one as a single byte.
 * Clear sets all of them to UNKNOWN, which is also the state of a new item. Write and Read move
 * the eight bytes in the same fixed order, Overall first and ATQ last, so a field added to one
 * must be added at the same place in the other.
 */
namespace AutoGasLib
{
    /// <summary>
    /// Pass/fail of one test speed: overall, per reading and the ATQ verdict.
    /// </summary>
    public class GTResultItem
    {
        public GTResult Overall;
        public GTResult Rpm;
        public GTResult Co;
        public GTResult Hc;
        public GTResult Lambda;
        public GTResult Nox;
        public GTResult SmokeOpacity;
        public GTResult ATQ;

        public GTResultItem()
        {
            Clear();
        }

        public void Clear()
        {
            Overall = GTResult.UNKNOWN;
            Rpm = GTResult.UNKNOWN;
            Co = GTResult.UNKNOWN;
            Hc = GTResult.UNKNOWN;
            Lambda = GTResult.UNKNOWN;
            Nox = GTResult.UNKNOWN;
            SmokeOpacity = GTResult.UNKNOWN;
            ATQ = GTResult.UNKNOWN;
        }

        public bool Write(EndianStream stream)
        {
            // Each verdict is cast to a byte, so the stream holds eight bytes per item.
            stream.WriteByte((byte)Overall);
            stream.WriteByte((byte)Rpm);
            stream.WriteByte((byte)Co);
            stream.WriteByte((byte)Hc);
            stream.WriteByte((byte)Lambda);
            stream.WriteByte((byte)Nox);
            stream.WriteByte((byte)SmokeOpacity);
            stream.WriteByte((byte)ATQ);
            return true;
        }

        public bool Read(EndianStream stream)
        {
            // The byte is cast straight back to GTResult, so a byte with no named member still
            // gives a value.
            Overall = (GTResult)stream.ReadByte();
            Rpm = (GTResult)stream.ReadByte();
            Co = (GTResult)stream.ReadByte();
            Hc = (GTResult)stream.ReadByte();
            Lambda = (GTResult)stream.ReadByte();
            Nox = (GTResult)stream.ReadByte();
            SmokeOpacity = (GTResult)stream.ReadByte();
            ATQ = (GTResult)stream.ReadByte();
            return true;
        }
    }
}
