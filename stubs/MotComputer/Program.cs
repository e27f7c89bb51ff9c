// Stands in for the MOT computer at the other end of the tester's VOSA serial links
// (MotGasServer and MotSmokeServer of AutoGasLib); its frames are written out here by hand, from
// the MOT side. Run against the program over a pseudo-terminal pair (socat), with ptymodem.so
// preloaded (see ptymodem.c).
//   MotComputer gas <port>     asks the tester's gas server for its status and the last test's
//                              data and prints the answers.
//   MotComputer smoke <port>   answers the tester's smoke server: card present, the vehicle
//                              details and test parameters of the registration asked for, and
//                              takes test results; prints each request. Runs until stopped.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Text;

namespace MotComputer
{
    internal static class Program
    {
        private static readonly Encoding Text = Encoding.GetEncoding(1252);

        private static int Main(string[] args)
        {
            if (args.Length != 2 || (args[0] != "gas" && args[0] != "smoke"))
            {
                Console.Error.WriteLine("usage: MotComputer gas|smoke <port>");
                return 2;
            }
            SerialPort port = new SerialPort(args[1], 9600, Parity.Even, 8, StopBits.One);
            port.ReadTimeout = 2000;
            port.Open();
            if (args[0] == "gas")
                AskGas(port);
            else
                AnswerSmoke(port);
            port.Close();
            return 0;
        }

        // Gas: a request is [length 4][command][checksum low][checksum high]; the answer repeats the
        // command and carries data. The checksum is the sum of the bytes before it.
        private static void AskGas(SerialPort port)
        {
            byte[] status = GasRequest(port, 0);
            if (status == null)
                return;
            Console.WriteLine("status: 0x" + status[0].ToString("X2") + ((status[0] & 0x20) != 0 ? " (test data available)" : " (no test data)"));
            byte[] test = GasRequest(port, 1);
            if (test != null)
                PrintGasTest(new BinaryReader(new MemoryStream(test)));
        }

        private static byte[] GasRequest(SerialPort port, byte command)
        {
            // The server takes a pause of 50 ms or more as the start of a new frame
            System.Threading.Thread.Sleep(100);
            byte[] request = { 4, command, (byte)(4 + command), 0 };
            port.Write(request, 0, request.Length);
            try
            {
                int length = port.ReadByte();
                byte[] frame = new byte[length];
                frame[0] = (byte)length;
                for (int i = 1; i < length; i++)
                    frame[i] = (byte)port.ReadByte();
                int sum = 0;
                for (int i = 0; i < length - 2; i++)
                    sum += frame[i];
                if (frame[1] != command || (frame[length - 2] | (frame[length - 1] << 8)) != (sum & 0xFFFF))
                {
                    Console.WriteLine("command " + command + ": bad answer " + BitConverter.ToString(frame));
                    return null;
                }
                byte[] data = new byte[length - 4];
                Array.Copy(frame, 2, data, 0, data.Length);
                return data;
            }
            catch (TimeoutException)
            {
                Console.WriteLine("command " + command + ": no answer");
                return null;
            }
        }

        private static void PrintGasTest(BinaryReader r)
        {
            Console.WriteLine("test data: procedure " + r.ReadByte() + ", rpm " + (r.ReadByte() == 0 ? "manual" : "measured") + ", oil temperature by " + (r.ReadByte() == 1 ? "sensor" : "other"));
            Console.WriteLine("  oil temperature initial " + r.ReadInt16() + ", min limit " + r.ReadInt16() + ", final " + r.ReadInt16());
            Console.WriteLine("  fast idle limits: rpm " + r.ReadInt16() + "-" + r.ReadInt16() + ", lambda " + r.ReadInt16() / 1000.0 + "-" + r.ReadInt16() / 1000.0);
            Console.WriteLine("  fast idle 1: rpm " + r.ReadInt16() + ", CO " + r.ReadInt16() / 1000.0 + ", HC " + r.ReadInt16() + ", lambda " + r.ReadInt16() / 1000.0);
            Console.WriteLine("  fast idle 2: rpm " + r.ReadInt16() + ", CO " + r.ReadInt16() / 1000.0 + ", HC " + r.ReadInt16() + ", lambda " + r.ReadInt16() / 1000.0);
            Console.WriteLine("  idle limits: rpm " + r.ReadInt16() + "-" + r.ReadInt16() + ", CO max " + r.ReadInt16() / 1000.0);
            Console.WriteLine("  idle: rpm " + r.ReadInt16() + ", CO " + r.ReadInt16() / 1000.0 + ", HC " + r.ReadInt16());
            int second = r.ReadByte(), minute = r.ReadByte(), hour = r.ReadByte(), day = r.ReadByte(), month = r.ReadByte();
            Console.WriteLine("  date " + r.ReadUInt16() + "-" + month + "-" + day + " " + hour + ":" + minute + ":" + second + ", duration " + r.ReadByte() + " min");
            Console.WriteLine("  odometer " + r.ReadUInt32() + " km, engine " + r.ReadUInt16() + " cc");
            Console.WriteLine("  make '" + Field(r, 18) + "', model '" + Field(r, 18) + "', registration '" + Field(r, 10) + "'");
            byte result = r.ReadByte();
            Console.WriteLine("  result 0x" + result.ToString("X2") + ": overall " + ((result & 0x01) != 0 ? "PASS" : "FAIL") + ((result & 0x80) != 0 ? ", test complete" : ", not complete"));
        }

        private static string Field(BinaryReader r, int length)
        {
            return Text.GetString(r.ReadBytes(length)).TrimEnd('\0');
        }

        // Smoke: frames are DLE STX [command or status][length][data][XOR check] DLE ETX, with each
        // DLE inside doubled. Requests: 'Q' presence, 'P' read (data: record type, registration),
        // 'W' write (test result).
        private static void AnswerSmoke(SerialPort port)
        {
            while (true)
            {
                List<byte> body = ReadSmokeFrame(port);
                if (body == null || body.Count < 2)
                    continue;
                char command = (char)body[0];
                byte[] data = body.GetRange(2, body[1]).ToArray();
                const byte CardPresent = 0x01;
                if (command == 'Q')
                {
                    Console.WriteLine("presence check");
                    WriteSmokeFrame(port, CardPresent, new byte[0]);
                }
                else if (command == 'P' && data.Length == 13)
                {
                    string rego = Text.GetString(data, 1, 12).TrimEnd('\0');
                    Console.WriteLine("read " + (data[0] == 1 ? "vehicle details" : "test parameters") + " of " + rego);
                    if (data[0] == 1)
                        WriteSmokeFrame(port, CardPresent, VehicleDetails(rego));
                    else
                        WriteSmokeFrame(port, CardPresent, new byte[] { 30, 100, 0xC2, 0x01, 0x5E, 0x01, 0x5E, 0x01, 0, 0, 0, 0, 0, 0, 0, 0 });
                }
                else if (command == 'W')
                {
                    // [type][registration 12][1][result][procedure][8 spaces][expiry 3][VTS 10][model 5]
                    // [date and time 6][minutes][sensor][oil][six readings][mean][zero] (m-1 x 100, LE)
                    StringBuilder readings = new StringBuilder();
                    for (int i = 0; i < 6 && 52 + 2 * i < data.Length; i++)
                    {
                        int word = data[51 + 2 * i] | data[52 + 2 * i] << 8;
                        readings.Append(word == 0xFFFF ? " -" : " " + word / 100.0);
                    }
                    Console.WriteLine("test result of " + Text.GetString(data, 1, 12).TrimEnd('\0')
                        + ": result " + (data[14] == 1 ? "PASS" : data[14] == 0 ? "FAIL" : data[14].ToString())
                        + ", readings" + readings + ", mean " + (data[63] | data[64] << 8) / 100.0
                        + " (" + BitConverter.ToString(data) + ")");
                    WriteSmokeFrame(port, CardPresent, new byte[0]);
                }
                else
                {
                    Console.WriteLine("request '" + command + "': " + BitConverter.ToString(data));
                    WriteSmokeFrame(port, CardPresent | 0x20, new byte[0]);
                }
            }
        }

        /// <summary>Records [type][length][text]: MOT test number, registration, tester, VIN, make, model, engine size.</summary>
        private static byte[] VehicleDetails(string rego)
        {
            List<byte> records = new List<byte>();
            string[] values = { "MOT123456", rego, "TESTER01", "WDB9066331S123456", "MERCEDES", "SPRINTER", "2148" };
            for (int type = 0; type < values.Length; type++)
            {
                byte[] value = Text.GetBytes(values[type]);
                records.Add((byte)type);
                records.Add((byte)value.Length);
                records.AddRange(value);
            }
            return records.ToArray();
        }

        /// <summary>Waits for the next byte (Mono fails a blocking read of an idle pseudo-terminal).</summary>
        private static int Next(SerialPort port)
        {
            while (true)
            {
                try
                {
                    if (port.BytesToRead > 0)
                        return port.ReadByte();
                }
                catch (IOException)
                {
                }
                System.Threading.Thread.Sleep(1);
            }
        }

        private static List<byte> ReadSmokeFrame(SerialPort port)
        {
            while (Next(port) != 0x10 || Next(port) != 0x02)
            {
            }
            List<byte> body = new List<byte>();
            while (true)
            {
                int b = Next(port);
                if (b == 0x10)
                {
                    b = Next(port);
                    if (b == 0x03)
                        break;
                }
                body.Add((byte)b);
            }
            // the last byte is the check: XOR of everything before it
            byte check = 0;
            for (int i = 0; i < body.Count - 1; i++)
                check ^= body[i];
            if (body.Count < 3 || check != body[body.Count - 1])
            {
                Console.WriteLine("bad frame " + BitConverter.ToString(body.ToArray()));
                port.Write(new byte[] { 0x10, 0x15 }, 0, 2);
                return null;
            }
            body.RemoveAt(body.Count - 1);
            return body;
        }

        private static void WriteSmokeFrame(SerialPort port, byte status, byte[] data)
        {
            List<byte> body = new List<byte> { status, (byte)data.Length };
            body.AddRange(data);
            byte check = 0;
            foreach (byte b in body)
                check ^= b;
            body.Add(check);
            List<byte> frame = new List<byte> { 0x10, 0x02 };
            foreach (byte b in body)
            {
                if (b == 0x10)
                    frame.Add(0x10);
                frame.Add(b);
            }
            frame.Add(0x10);
            frame.Add(0x03);
            port.Write(frame.ToArray(), 0, frame.Count);
        }
    }
}
