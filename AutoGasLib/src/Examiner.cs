/*
 * Holds one examiner's name, id, test count and latest test date, and converts it to and from a
 * tagged binary record. Write emits an Int32 tag, three length-prefixed strings, the test count
 * and the date's ticks; Read expects exactly that order and returns null on a wrong tag or any
 * failed read.
 */
using System;
using System.IO;

namespace AutoGasLib
{
    public class Examiner
    {
        /// <summary>
        /// Tag written at the start of each record; Read rejects a record whose first Int32
        /// differs, though those four bytes are already consumed.
        /// </summary>
        static int FILEREC_HEADER = 0x00066221;

        public string firstName;
        public string lastName;
        public string id;
        public int noOfTests;

        public DateTime recentTestDate;

        public Examiner()
        {
            firstName = "";
            lastName = "";
            id = "";
            noOfTests = 0;
            recentTestDate = new DateTime();
        }

        public string getFullName()
        {
            // Trim drops the separating space when a name part is empty, so a lastName alone comes
            // back without a leading space.
            return (firstName + " " + lastName).Trim();
        }

        public void markNewTest()
        {
            this.noOfTests++;
            // Stamped with local time.
            this.recentTestDate = DateTime.Now;
        }

        public static Examiner Read(BinaryReader reader)
        {
            Examiner p = new Examiner();

            int header;

            try
            {
                header = reader.ReadInt32();
            }
            catch
            {
                return null;
            }

            if (header == FILEREC_HEADER)
            {
                try
                {
                    p.firstName = reader.ReadString();
                }
                catch
                {
                    return null;
                }
                try
                {
                    p.lastName = reader.ReadString();
                }
                catch
                {
                    return null;
                }
                try
                {
                    p.id = reader.ReadString();
                }
                catch
                {
                    return null;
                }
                try
                {
                    p.noOfTests = reader.ReadInt32();
                }
                catch
                {
                    return null;
                }
                try
                {
                    // Ticks are restored without their DateTimeKind, so the date comes back with
                    // Kind set to Unspecified.
                    p.recentTestDate = new DateTime(reader.ReadInt64());
                }
                catch
                {
                    return null;
                }
                return p;
            }

            return null;
        }

        /// <summary>
        /// Returns false if any write throws, possibly after part of the record was already
        /// written.
        /// </summary>
        public bool Write(BinaryWriter writer)
        {
            try
            {
                writer.Write(FILEREC_HEADER);
                writer.Write(this.firstName);
                writer.Write(this.lastName);
                writer.Write(this.id);
                writer.Write(this.noOfTests);
                writer.Write(this.recentTestDate.Ticks);
            }
            catch
            {
                return false;
            }
            return true;
        }

    }
}
