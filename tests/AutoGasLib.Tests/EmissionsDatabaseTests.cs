using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using EmissionsDb;
using Xunit;

namespace AutoGasLib.Tests
{
    public class EmissionsDatabaseTests
    {
        // Saved text layout: type, make, model, series, Custom, then the idle and fast-idle limits
        // as ten "min;max|" pairs (oil, rpm, CO, CO2, O2, HC, NOx, lambda, smoke, ATQ).
        private const string Idle = "60;-32000|450;1500|-32000;0.3|-32000;-32000|-32000;-32000|-32000;200|-32000;1000|-32000;-32000|-32000;41.58|-32000;40|";
        private const string Fast = "60;-32000|2500;3000|-32000;0.2|-32000;-32000|-32000;-32000|-32000;150|-32000;1000|0.97;1.03|-32000;41.58|-32000;40|";

        /// <summary>
        /// Reads the database as the meter does: the 13-byte header, then from the make table
        /// through each address to the model table, the series table and the 20-byte limits.
        /// </summary>
        [Fact]
        public void CompiledDatabaseLeadsFromMakeToModelToSeriesToItsLimits()
        {
            string src = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".dat");
            string bin = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".bin");
            File.WriteAllLines(src, new[] {
                "Emission Database v1",
                "0\tFORD\tFOCUS\t1.6 ZETEC\tFalse\t" + Idle + "\t" + Fast,
                "0\tFord\tFiesta\t1.25\tFalse\t" + Idle + "\t" + Fast.Replace("2500;3000", "2200;2800"),
                "0\tTOYOTA\tCOROLLA\t1.8\tFalse\t" + Idle.Replace("-32000;0.3", "-32000;0.5") + "\t" + Fast,
            }, Encoding.GetEncoding(1252));
            Assert.True(EmissionsDatabase.CompileToBinary(bin, src, 0x01020304));
            byte[] db = File.ReadAllBytes(bin);
            File.Delete(src);
            File.Delete(bin);

            BinaryReader r = new BinaryReader(new MemoryStream(db));
            Assert.Equal(21625, r.ReadUInt16());
            Assert.Equal(19, r.ReadByte());
            Assert.Equal(2, r.ReadUInt16());        // makes
            Assert.Equal(3, r.ReadUInt16());        // models
            Assert.Equal(3, r.ReadUInt16());        // series
            Assert.Equal(0x01020304u, r.ReadUInt32());

            List<KeyValuePair<string, uint>> makes = Table(r, 13);
            Assert.Equal(new[] { "FORD", "TOYOTA" }, makes.ConvertAll(e => e.Key));
            List<KeyValuePair<string, uint>> ford = Table(r, makes[0].Value);
            Assert.Equal(new[] { "FOCUS", "FIESTA" }, ford.ConvertAll(e => e.Key));
            List<KeyValuePair<string, uint>> fiesta = Table(r, ford[1].Value);
            Assert.Equal("1.25", Assert.Single(fiesta).Key);

            // Idle CO, rpm min and max; fast-idle CO, HC, lambda min and max (x 1000), rpm min and
            // max; oil; ATQ.
            r.BaseStream.Position = fiesta[0].Value;
            short[] limits = new short[9];
            for (int i = 0; i < limits.Length; i++)
                limits[i] = r.ReadInt16();
            Assert.Equal(new short[] { 300, 450, 1500, 200, 150, 970, 1030, 2200, 2800 }, limits);
            Assert.Equal(new byte[] { 60, 40 }, r.ReadBytes(2));

            List<KeyValuePair<string, uint>> corolla = Table(r, Table(r, makes[1].Value)[0].Value);
            r.BaseStream.Position = corolla[0].Value;
            Assert.Equal(500, r.ReadInt16());
            // The Toyota record is the last one and ends the file.
            Assert.Equal(db.Length, (int)corolla[0].Value + 20);
        }

        /// <summary>
        /// A table: a count byte, then for each entry a length byte, the title and the address of
        /// what it leads to.
        /// </summary>
        private static List<KeyValuePair<string, uint>> Table(BinaryReader r, long address)
        {
            r.BaseStream.Position = address;
            List<KeyValuePair<string, uint>> entries = new List<KeyValuePair<string, uint>>();
            int count = r.ReadByte();
            for (int i = 0; i < count; i++)
            {
                string title = Encoding.GetEncoding(1252).GetString(r.ReadBytes(r.ReadByte()));
                entries.Add(new KeyValuePair<string, uint>(title, r.ReadUInt32()));
            }
            return entries;
        }
    }
}
