/*
 * Serves a client over the serial port inherited from MotServer, answering command frames from a
 * background thread. The constructor starts that thread at once; it idles until Connect puts the
 * base class into the Listening state. It then reads one byte at a time, takes the first byte of
 * each frame as the frame's total length, and treats a pause of 50 ms or more as the start of a
 * new frame. Complete frames go through MotGasPacket.Parse and ProcessIncomingPacket, and the
 * reply is written back under the same command. The test record that is served is set beforehand
 * through SetNewTest, which encodes it once with ConvertTestToBytes, while error and availability
 * bits build up in statusCode.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Threading;

namespace AutoGasLib
{
    public class MotGasServer : MotServer
    {
        /// <summary>
        /// Encoded test record returned for SEND_TEST_DATA; null when no test has been set.
        /// </summary>
        private byte[] testData;
        /// <summary>
        /// Stored status bits. The listener thread sets and clears LENGTH_ERR and CHECKSUM_ERR,
        /// SetNewTest manages TESTDATA_AVAIL, and the ERROR bit is added only when StatusCode is
        /// read.
        /// </summary>
        private MotStatusCode statusCode;
        private Thread threadListener;
        /// <summary>
        /// At 0 the listener loop runs. Close sets it to 1 to stop the loop, and the thread also
        /// sets it to 1 as it exits.
        /// </summary>
        private int killFlag;

        public MotGasServer()
        {
            killFlag = 0;
            testData = null;
            statusCode = MotStatusCode.NONE;
            threadListener = null;
            // The listener starts before any port is connected; it sleeps in 1 ms steps until
            // Status becomes Listening.
            this.StartListening();
        }

        private void StartListening()
        {
            // killFlag is cleared before StopListening so that its wait loop exits at once and any
            // earlier thread is aborted straight away. The flag must also be 0 when the new thread
            // starts, or the thread's loop would end immediately.
            killFlag = 0;
            StopListening();
            threadListener = new Thread(new ThreadStart(ListenThreadFunc));
            threadListener.Start();
        }

        public void StopListening()
        {
            if (threadListener != null)
            {
                if (threadListener.IsAlive)
                {
                    // While killFlag is 1, this polls in 1 ms sleeps for at most 100 rounds before
                    // aborting the thread. Exceptions from Abort are ignored, and the reference is
                    // dropped in every case.
                    int timeout = 100;
                    while (killFlag == 1)
                    {
                        Thread.Sleep(1);
                        timeout--;
                        if (timeout == 0)
                            break;
                    }

                    try
                    {
                        threadListener.Abort();
                    }
                    catch
                    {
                    }
                }
                threadListener = null;
            }
        }

        public void ClearTestData()
        {
            this.SetNewTest(null);
        }

        public void SetNewTest(GasTestType test)
        {
            // The data and the TESTDATA_AVAIL bit are cleared first, so passing null, as
            // ClearTestData does, leaves no earlier record being served.
            testData = null;
            statusCode = statusCode & ~MotStatusCode.TESTDATA_AVAIL;

            if (test != null)
            {
                // The test is encoded now, so later changes to the GasTestType object do not reach
                // the client until SetNewTest is called again.
                testData = ConvertTestToBytes(test);
                statusCode = statusCode | MotStatusCode.TESTDATA_AVAIL;
            }
        }

        /// <summary>
        /// When the port is open, writes cmd as a 4-byte frame with no data: length 4, the command,
        /// then the little-endian sum 4 + cmd. Nothing is read back, and the result is null in
        /// every case.
        /// </summary>
        public MotGasPacket RequestCmd(MotGasCommand cmd)
        {
            // create packet to send
            MotGasPacket packet = new MotGasPacket(cmd, null);
            if (Port != null && Port.IsOpen == true)
            {
                byte[] out_buffer = packet.ToBytes();
                Port.Write(out_buffer, 0, out_buffer.Length);
            }

            return null;
        }

        public override void Close()
        {
            // Disconnect closes the port first. Setting killFlag before StopListening makes the
            // listener loop end on its next pass.
            Disconnect();
            killFlag = 1;
            StopListening();
        }

        //
        // The client will poll the MOT status flags to check the operational status. 
        // Where errors are detected, the appropriate bits are set. A loop counter is provided that can be used to measure cycle time,    
        // to allow detection of a server which has hung, is overloaded or broken.As much detail is provided in the status bits as possible    
        // on startup and test issues, to enable closed loop handling of errors.It is also possible to see what level of functionality is available 
        // by checking these fields.
        //
        public MotStatusCode StatusCode
        {
            get
            {
                // ERROR is masked out of the stored value and then recomputed, so it is set
                // exactly when any of the four error bits is present. For example, a stored
                // CHECKSUM_ERR is reported as CHECKSUM_ERR plus ERROR.
                MotStatusCode code = statusCode;
                code = code & ~MotStatusCode.ERROR;

                // Auto-set the Error status code bit
                if ((code & (MotStatusCode.CHECKSUM_ERR |
                             MotStatusCode.LENGTH_ERR |
                             MotStatusCode.PARITY_ERR |
                             MotStatusCode.TIMEOUT_ERR)) != 0)
                    code = code | MotStatusCode.ERROR;

                return code;
            }
        }
        ////////
        // Private members
        private void ListenThreadFunc()
        {
            // State of the frame being assembled: inPtr counts the bytes received, remainingChars
            // holds the expected frame length taken from the first byte, and msgStartTime holds
            // the tick of the last byte read. Starting msgStartTime at 0 makes the first byte
            // always look like it follows a long gap.
            byte[] buffer = new byte[512];
            int inPtr = 0;
            int remainingChars = 0;
            long msgStartTime = 0;

            while (killFlag == 0)
            {
                if (Status == MotServerStatus.Listening)
                {
                    // The port reference is copied once per pass, so the checks and the read below
                    // all use the same object even if Disconnect clears the field meanwhile.
                    SerialPort thisPort = Port;
                    if (thisPort != null && thisPort.IsOpen && thisPort.BytesToRead > 0)
                    {
                        long tickTime = DateTime.Now.Ticks;
                        // DateTime ticks are 100 ns, so dividing the difference by 10000 gives
                        // milliseconds.
                        double elapsedMs = ((tickTime - msgStartTime) / 10000.0);
                        // msgStartTime is updated on every byte read, so this measures the gap
                        // between bytes. A gap of 50 ms or more throws away any partial frame and
                        // starts a new one.
                        if (elapsedMs >= 50.0)
                        {
                            remainingChars = 0;
                            inPtr = 0;
                        }

                        // stop reading more characters if our inbuffer is almost full
                        if (inPtr < buffer.Length)
                        {
                            msgStartTime = tickTime;
                            bool byteRead = true;
                            try
                            {
                                buffer[inPtr++] = (byte)thisPort.ReadByte();
                            }
                            catch
                            {
                                byteRead = false;
                            }

                            if (byteRead)
                            {
                                // The first byte of a frame is its total length, counting the two
                                // header and two checksum bytes, so the smallest valid frame is 4
                                // bytes. A smaller value is dropped at once and flagged as
                                // LENGTH_ERR; a valid one clears that flag.
                                if (inPtr == 1)
                                {
                                    remainingChars = buffer[0];
                                    if (remainingChars < 4)
                                    {
                                        inPtr = 0;
                                        remainingChars = 0;
                                        statusCode = statusCode | MotStatusCode.LENGTH_ERR;
                                    }
                                    else
                                    {
                                        statusCode = statusCode & ~MotStatusCode.LENGTH_ERR;
                                    }

                                }
                                else if (inPtr == remainingChars)
                                {
                                    // parse the packet
                                    MotGasPacket packet = MotGasPacket.Parse(buffer);
                                    // Only a frame that passes Parse's length and checksum test
                                    // and carries no data bytes is handled. Any other frame,
                                    // including a valid one with a payload, sets CHECKSUM_ERR. For
                                    // example, the 4-byte frame 4, cmd, then the low and high
                                    // bytes of 4 + cmd, is accepted.
                                    if (packet != null && (packet.data == null || packet.data.Length == 0))
                                    {
                                        statusCode = statusCode & ~MotStatusCode.CHECKSUM_ERR;

                                        // process the packet
                                        byte[] data = ProcessIncomingPacket(packet);
                                        // A null result means the command has no reply, so nothing
                                        // is written back.
                                        if (data != null)
                                        {
                                            MotGasPacket temp = new MotGasPacket(packet.cmd, data);

                                            // send the response
                                            byte[] resp = temp.ToBytes();
                                            try
                                            {
                                                // Write errors are swallowed, so a failed reply
                                                // leaves no trace in statusCode.
                                                Port.Write(resp, 0, resp.Length);
                                            }
                                            catch
                                            {
                                            };
                                        }
                                    }
                                    else
                                    {
                                        statusCode = statusCode | MotStatusCode.CHECKSUM_ERR;
                                    }
                                    // The counters are reset whether or not the frame was
                                    // accepted, so the next byte starts a new frame.
                                    inPtr = 0;
                                    remainingChars = 0;
                                }
                            }
                        }
                    }
                }
                System.Threading.Thread.Sleep(1);   // go easy on the processor please
            }

            killFlag = 1;
        }

        private byte[] ProcessIncomingPacket(MotGasPacket packet)
        {
            byte[] data = null;

            // Commands other than the three below leave data null and get no reply.
            switch ((MotGasCommand)packet.cmd)
            {
                // Clears the served test and acknowledges with the single byte 0x01.
                case MotGasCommand.CLEAR_TEST_DATA:
                    ClearTestData();
                    data = new byte[1];
                    data[0] = (byte)0x01;
                    break;

                case MotGasCommand.SEND_STATUS:
                    data = new byte[1];
                    // The status is cast to a byte, so only its low eight bits reach the client,
                    // with ERROR already worked out by StatusCode.
                    data[0] = (byte)this.StatusCode;
                    break;

                case MotGasCommand.SEND_TEST_DATA:
                    // With no test set, the result stays null and the request gets no reply at
                    // all. The 106-byte record fits within the 251-byte data limit of
                    // MotGasPacket.ToBytes, so it goes out as a 110-byte frame.
                    if (this.testData != null)
                        data = (byte[])this.testData;
                    break;
            }

            return data;
        }

        /// <summary>
        /// Builds a fixed 106-byte little-endian record from the test; a null test gives an empty
        /// array. The field order is the wire format. It runs: three flag bytes; 16-bit values
        /// scaled by floatToWord (temperatures, rpm and HC by 1, CO and lambda by 1000); five date
        /// bytes and a 16-bit year; one byte for Duration divided by 60; a 32-bit odometer; a
        /// 16-bit engine size; the padded make, model and registration text; and a result byte.
        /// </summary>
        public static byte[] ConvertTestToBytes(GasTestType test)
        {
            MemoryStream memStream = new MemoryStream();
            System.IO.BinaryWriter writer = new BinaryWriter(memStream);

            byte[] array, TxtArray;
            if (test != null)
            {
                writer.Write((byte)test.Procedure);
                // The first flag byte is 0 for manual rpm and 1 otherwise. The next byte is 1 only
                // for a sensor temperature check.
                if (test.IsRpmManual())
                    writer.Write((byte)0);
                else
                    writer.Write((byte)1);

                if (test.TempCheckMethod == GTTempCheckType.SENSOR)
                    writer.Write((byte)1);
                else
                    writer.Write((byte)0);

                // An invalid temperature is sent as 0xFFFF instead of a scaled value.
                if (test.IsTemperatureValid(test.Meas.OilTempInitalValue) == false)
                    writer.Write((UInt16)0xffff);
                else
                    writer.Write(Misc.floatToWord(test.Meas.OilTempInitalValue, 1));

                writer.Write(Misc.floatToWord(test.OilTempLimit.MinLimit, 1));

                if (test.IsTemperatureValid(test.Meas.OilTempFinalValue) == false)
                    writer.Write((UInt16)0xffff);
                else
                    writer.Write(Misc.floatToWord(test.Meas.OilTempFinalValue, 1));

                writer.Write(Misc.floatToWord(test.Limits.FastIdle.Rpm.MinLimit, 1));
                writer.Write(Misc.floatToWord(test.Limits.FastIdle.Rpm.MaxLimit, 1));

                // Lambda and CO are sent in thousandths, so a lambda of 1.5 becomes 1500.
                writer.Write(Misc.floatToWord(test.Limits.FastIdle.Lambda.MinLimit, 1000));
                writer.Write(Misc.floatToWord(test.Limits.FastIdle.Lambda.MaxLimit, 1000));

                writer.Write(Misc.floatToWord(test.Meas.FastIdle1Data.Rpm, 1));
                writer.Write(Misc.floatToWord(test.Meas.FastIdle1Data.Co, 1000));
                writer.Write(Misc.floatToWord(test.Meas.FastIdle1Data.Hc, 1));
                writer.Write(Misc.floatToWord(test.Meas.FastIdle1Data.Lambda, 1000));

                writer.Write(Misc.floatToWord(test.Meas.FastIdle2Data.Rpm, 1));
                writer.Write(Misc.floatToWord(test.Meas.FastIdle2Data.Co, 1000));
                writer.Write(Misc.floatToWord(test.Meas.FastIdle2Data.Hc, 1));
                writer.Write(Misc.floatToWord(test.Meas.FastIdle2Data.Lambda, 1000));

                writer.Write(Misc.floatToWord(test.Limits.Idle.Rpm.MinLimit, 1));
                writer.Write(Misc.floatToWord(test.Limits.Idle.Rpm.MaxLimit, 1));
                writer.Write(Misc.floatToWord(test.Limits.Idle.Co.MaxLimit, 1000));

                writer.Write(Misc.floatToWord(test.Meas.IdleData.Rpm, 1));
                writer.Write(Misc.floatToWord(test.Meas.IdleData.Co, 1000));
                writer.Write(Misc.floatToWord(test.Meas.IdleData.Hc, 1));

                // Date fields go least significant first: second, minute, hour, day, month, then
                // the year as two bytes.
                writer.Write((byte)test.TestDateTime.Second);
                writer.Write((byte)test.TestDateTime.Minute);
                writer.Write((byte)test.TestDateTime.Hour);
                writer.Write((byte)test.TestDateTime.Day);
                writer.Write((byte)test.TestDateTime.Month);
                writer.Write((UInt16)test.TestDateTime.Year);
                writer.Write((byte)(test.Duration / 60));

                writer.Write((UInt32)(test.Vehicle.odometerKm));
                writer.Write((UInt16)(test.Vehicle.engineSizeCc));

                // The text fields are fixed at 18, 18 and 10 bytes, zero-padded and cut off if
                // longer, so the record length does not depend on the strings.
                TxtArray = Misc.padString(test.Vehicle.make, 18, 0);
                writer.Write(TxtArray);

                TxtArray = Misc.padString(test.Vehicle.model, 18, 0);
                writer.Write(TxtArray);

                TxtArray = Misc.padString(test.Vehicle.rego, 10, 0);
                writer.Write(TxtArray);

                // Result bits: 0x01 overall pass, 0x02 fast idle pass, 0x04 second fast idle data
                // valid, 0x08 second fast idle pass, 0x10 idle pass, 0x80 test complete. For
                // example, an overall pass and an idle pass on a complete test give 0x91.
                byte b = 0x00;
                if (test.Results.Overall == GTResult.PASS)
                    b = (byte)(b | 0x01);
                if (test.Results.Idle.Overall == GTResult.PASS)
                    b = (byte)(b | 0x10);
                if (test.Results.FastIdle.Overall == GTResult.PASS)
                    b = (byte)(b | 0x02);
                if (test.Meas.FastIdle2Data.IsValid == 1)
                    b = (byte)(b | 0x04);
                if (test.Results.FastIdle2.Overall == GTResult.PASS)
                    b = (byte)(b | 0x08);
                if (test.TestStatus == GTTestStatus.COMPLETE)
                    b = (byte)(b | 0x80);

                writer.Write((byte)b);
            }

            // GetBuffer returns the whole internal buffer, which can be longer than what was
            // written, so only Position bytes are copied out.
            array = new byte[memStream.Position];
            TxtArray = memStream.GetBuffer();
            if (TxtArray.Length >= array.Length)
                Array.Copy(TxtArray, array, array.Length);

            writer.Close();
            memStream.Close();

            return array;
        }
    }
}
