/*
 * Holds a test station's name, address and number and serialises them as three fixed-width strings
 * in that order. Read uses the same order and widths as Write. CopyFrom takes all three values
 * from another station, and Clear resets them to empty strings.
 */
namespace AutoGasLib
{
    public class GTVehicleTestStation
    {
        /// <summary>
        /// The widths of the test database's VTS fields.
        /// </summary>
        public static int LEN_NAME = 30;
        public static int LEN_ADDRESS = 50;
        public static int LEN_NUMBER = 12;
        public string Name = "";
        public string Address = "";
        public string Number = "";

        public GTVehicleTestStation()
        {
            Clear();
        }
        public void Clear()
        {
            Name = "";
            Address = "";
            Number = "";
        }
        /// <summary>
        /// A null item throws NullReferenceException on the first field. Strings are immutable, so
        /// a later change to either station does not affect the other.
        /// </summary>
        public void CopyFrom(GTVehicleTestStation item)
        {
            Name = item.Name;
            Address = item.Address;
            Number = item.Number;
        }
        public bool Write(EndianStream stream)
        {
            stream.WriteString(Name, LEN_NAME);
            stream.WriteString(Address, LEN_ADDRESS);
            stream.WriteString(Number, LEN_NUMBER);
            return true;
        }
        public bool Read(EndianStream stream)
        {
            Name = stream.ReadString(LEN_NAME);
            Address = stream.ReadString(LEN_ADDRESS);
            Number = stream.ReadString(LEN_NUMBER);
            return true;
        }
    }
}
