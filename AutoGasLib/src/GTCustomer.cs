/*
 * Holds a customer record of four text fields and serializes it through an EndianStream, with
 * Write and Read handling the fields in the same order and widths so a written record reads back
 * field for field.
 */
namespace AutoGasLib
{
    public class GTCustomer
    {
        /// <summary>
        /// Field widths passed to the stream; changing any of them changes the record layout for
        /// both Write and Read.
        /// </summary>
        public static int LEN_NAME = 32;
        public static int LEN_TITLE = 32;
        public static int LEN_CONTACT = 32;
        public static int LEN_ADDRESS = 64;
        public string Name = "";
        public string Title = "";
        public string Contact = "";
        public string Address = "";

        public GTCustomer()
        {
            Clear();
        }
        public void Clear()
        {
            Name = "";
            Title = "";
            Contact = "";
            Address = "";
        }
        public bool Write(EndianStream stream)
        {
            stream.WriteString(Name, LEN_NAME);
            stream.WriteString(Title, LEN_TITLE);
            stream.WriteString(Contact, LEN_CONTACT);
            stream.WriteString(Address, LEN_ADDRESS);
            return true;
        }
        /// <summary>
        /// Reads fields in Write's order; returns true regardless of content.
        /// </summary>
        public bool Read(EndianStream stream)
        {
            Name = stream.ReadString(LEN_NAME);
            Title = stream.ReadString(LEN_TITLE);
            Contact = stream.ReadString(LEN_CONTACT);
            Address = stream.ReadString(LEN_ADDRESS);
            return true;
        }
    }
}
