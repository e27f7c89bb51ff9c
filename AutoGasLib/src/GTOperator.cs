/*
 * Holds an operator's name and identification number and serialises them as two fixed-width
 * strings, name first. Read takes the fields in the same order and widths as Write, so the two
 * methods must change together.
 */
namespace AutoGasLib
{
    public class GTOperator
    {
        /// <summary>
        /// Name has the width of the test database's examiner field.
        /// </summary>
        public static int LEN_NAME = 32;
        /// <summary>
        /// Fixed width of IdentificationNo in both Write and Read.
        /// </summary>
        public static int LEN_IDENTIFICATIONNO = 16;
        public string Name = "";
        public string IdentificationNo = "";

        public GTOperator()
        {
            Clear();
        }
        public void Clear()
        {
            Name = "";
            IdentificationNo = "";
        }
        public bool Write(EndianStream stream)
        {
            stream.WriteString(Name, LEN_NAME);
            stream.WriteString(IdentificationNo, LEN_IDENTIFICATIONNO);
            return true;
        }
        public bool Read(EndianStream stream)
        {
            Name = stream.ReadString(LEN_NAME);
            IdentificationNo = stream.ReadString(LEN_IDENTIFICATIONNO);
            return true;
        }
    }
}
