/*
 * Talks to a smoke-meter unit over the port that MotServer provides, using DLE-framed packets.
 * MotSmokePacket builds the payloads: a 13-byte read request, or a full test-result record. Its
 * ToBytes adds the frame and doubles any DLE byte inside it. MotSmokeServer clears the port and
 * sends a packet, then GetResponse decodes the reply byte by byte. Each request method tries up to
 * four times, 50 ms apart, before it gives up. The listener thread holds no work; it only spins
 * until killFlag is set, and Close uses that flag to shut it down.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Management;
using System.IO.Ports;

namespace AutoGasLib
{
	/// <summary>
	/// One protocol frame: a command with its data bytes, a one-byte CRC, and a NAK flag and status
	/// byte that GetResponse fills in.
	/// </summary>
	public class MotSmokePacket
	{
		public MotSmokeDataPacket data;
		public byte crc;
		public bool isNak;
		public MotSmokeStatus status;

		public MotSmokePacket()
		{
			data = new MotSmokeDataPacket();
			crc = 0x00;
			isNak = false;
			status = 0;
		}

		/// <summary>
		/// The CRC is computed here from the command and data; ToBytes computes it again before
		/// sending.
		/// </summary>
		public MotSmokePacket(MotSmokeCommand cmd, byte[] data)
		{
			this.data = new MotSmokeDataPacket(cmd, data);
			crc = this.data.CalculateCRC();
			status = 0;
		}

		public static MotSmokePacket MakeReadPacket(int equipmentType, string vehicleRego)
		{
			byte[] d = GetData(equipmentType, vehicleRego);
			return new MotSmokePacket(MotSmokeCommand.READ, d);
		}

		/// <summary>
		/// Builds a 13-byte payload. Byte 0 is the equipment type cast to a byte. Bytes 1 to 12
		/// hold the rego in code page 1252, cut to 12 bytes or padded with zeros. For example,
		/// "AB1" gives [type,'A','B','1',0,0,0,0,0,0,0,0,0].
		/// </summary>
		private static byte[] GetData(int equipmentType, string vehicleRego)
		{
			if (vehicleRego == null)
				vehicleRego = "";
			byte[] bytes = Encoding.GetEncoding(1252).GetBytes(vehicleRego);
			byte[] result = new byte[13];

			result[0] = (byte)equipmentType;
			for (int i = 1; i < 13; i++)
			{
				if (i - 1 < bytes.Length)
					result[i] = bytes[i - 1];
				else
					result[i] = 0;
			}

			return result;
		}

		/// <summary>
		/// Writes the record in a fixed field order into a 1024-byte little-endian scratch buffer.
		/// The buffer is then cut to es.Position bytes, so the fixed size does not set the payload
		/// length.
		/// </summary>
		public static MotSmokePacket MakeTestPacket(GasTestType test)
		{
			byte[] result;
			byte[] dataArray = new byte[1024];
			EndianStream es = new EndianStream(dataArray, EndianStream.ENDIANTYPE.LITTLE_ENDIAN, true);
			DateTime expiryDate = test.SmokeCalibExpiry;

			result = GetData(3, test.Vehicle.rego);
			es.Write(result, result.Length);
			es.WriteByte(1);
			es.WriteByte((byte)test.Results.Overall);
			es.WriteByte((byte)test.Procedure);

			// Eight space bytes (0x20) fill a fixed-width field.
			result = new byte[8];
			for (int i = 0; i < result.Length; i++)
				result[i] = 0x20;
			es.Write(result, result.Length);
			es.WriteByte((byte)expiryDate.Day);
			es.WriteByte((byte)expiryDate.Month);
			// Years are sent as an offset from 2000, held to 0..255; for example, 2031 becomes 31.
			int year = expiryDate.Year - 2000;
			if (year < 0)
				year = 0;
			else if (year > 255)
				year = 255;
			es.WriteByte((byte)year);


			es.WriteString(test.VtsInfo.Number, 10);
			es.WriteString("SM130", 5);

			es.WriteByte((byte)test.TestDateTime.Day);
			es.WriteByte((byte)test.TestDateTime.Month);
			year = test.TestDateTime.Year - 2000;
			if (year < 0)
				year = 0;
			else if (year > 255)
				year = 255;

			es.WriteByte((byte)year);
			es.WriteByte((byte)test.TestDateTime.Hour);
			es.WriteByte((byte)test.TestDateTime.Minute);
			es.WriteByte((byte)test.TestDateTime.Second);
			// Duration is divided by 60 and truncated, so 299 becomes 4; the byte cast keeps only
			// the low 8 bits.
			int dur = (int)(test.Duration / 60);
			es.WriteByte((byte)dur);
			if (test.TempCheckMethod == GTTempCheckType.SENSOR)
				es.WriteByte(0x01);
			else
				es.WriteByte(0);
			// Oil temperature is sent as 0 when no sensor reading is used. Otherwise the first
			// reading is truncated and held to 0..90.
			if (test.Meas.SmokeOilTemp.Count == 0 ||
				test.TempCheckMethod != GTTempCheckType.SENSOR)
			{
				es.WriteByte(0);
			}
			else
			{
				int veh_oil = (int)test.Meas.SmokeOilTemp.GetValueAt(0);
				if (veh_oil < 0)
					veh_oil = 0;
				else if (veh_oil > 90)
					veh_oil = 90;
				es.WriteByte((byte)veh_oil);
			}
			// There are always six two-byte absorption slots. Slots beyond the recorded readings
			// are filled with 0xFFFF.
			for (int i = 0; i < 6; i++)
			{
				if (i >= test.Meas.SmokeAbsorption.Count)
				{
					es.WriteByte((byte)0xFF);
					es.WriteByte((byte)0xFF);
				}
				else
				{
					es.WriteInt16(Misc.floatToWord(test.Meas.SmokeAbsorption.GetValueAt(i), 100));
				}
			}
			// A VOID result sends 0xFFFF in place of the mean smoke value.
			if (test.Results.Overall == GTResult.VOID)
			{
				es.WriteByte((byte)0xFF);
				es.WriteByte((byte)0xFF);
			}
			else
			{
				es.WriteInt16(Misc.floatToWord(test.Meas.SmokeAbsorption.MeanSmoke, 100));
			}

			if (test.Meas.SmokeZeroVal.Count == 0)
			{
				es.WriteByte((byte)0xFF);
				es.WriteByte((byte)0xFF);
			}
			else
				es.WriteInt16(Misc.floatToWord(test.Meas.SmokeZeroVal.MeanSmoke, 100));

			// The reading count lets the receiver tell real slots from 0xFFFF padding.
			es.WriteByte((byte)test.Meas.SmokeAbsorption.Count);
			es.WriteByte(test.RepeatCount);
			es.WriteByte(0xFF);
			es.WriteByte(0xFF);

			byte[] inBytes = dataArray;
			int outLen = (int)es.Position;
			byte[] outBytes = new byte[outLen];
			Array.Copy(inBytes, outBytes, outLen);
				

			return new MotSmokePacket(MotSmokeCommand.WRITE, outBytes);
		}

		/// <summary>
		/// Frames the packet as DLE STX, cmd, length, data, CRC, DLE ETX. Any 0x10 in the cmd,
		/// length, data or CRC is sent twice, so only DLE STX and DLE ETX mark frame edges. For
		/// example, data [0x10,0x05] goes out as 10 10 05.
		/// </summary>
		public byte[] ToBytes()
		{
			List<byte> byteList = new List<byte>();
			
			this.crc = data.CalculateCRC();

			byteList.Add(0x10);
			byteList.Add(0x02);

			// If command is SI_DP_DLE, repeat the SI byte
			if (data.cmd == MotSmokeCommand.SI_DP_DLE)
				byteList.Add(0x10);
			byteList.Add((byte)data.cmd);
			// if the length is DLE DLE
			if (data.Length == 0x10)
				byteList.Add(0x10);
			// Length
			byteList.Add((byte)data.Length);
			if (data.Length > 0)
			{
				for (int i = 0; i < data.Length; i++)
				{
					if (data.dataBytes[i] == 0x10)
						byteList.Add(0x10);
					byteList.Add(data.dataBytes[i]);
				}
			}
			
			if (crc == 0x10)
				byteList.Add(0x10);
			byteList.Add(crc);
			byteList.Add(0x10);
			byteList.Add(0x03);
			return byteList.ToArray();                  
		}

	}

	/// <summary>
	/// Serial client for the smoke meter. Every request method is synchronous and blocks for up to
	/// about 3 s on each try.
	/// </summary>
	public class MotSmokeServer : MotServer
	{
		private MotStatusCode statusCode;
		private Thread threadListener;
		/// <summary>
		/// 0 means the listener should keep running. Close sets it to 1, and the listener also sets
		/// it to 1 as it exits.
		/// </summary>
		private int killFlag;

		public MotSmokeServer()
		{
			killFlag = 0;
			statusCode = MotStatusCode.NONE;
			threadListener = null;
			StartListening();
		}

		private void StartListening()
		{
			// killFlag is reset before StopListening, so its wait loop ends at once and any old
			// thread is aborted.
			killFlag = 0;
			StopListening();
			threadListener = new Thread(this.ListenThreadFunc);
			threadListener.Start();
		}

		public void StopListening()
		{
			if (threadListener != null)
			{
				if (threadListener.IsAlive)
				{
					// Waits at most about 100 ms while killFlag stays 1, then aborts the thread
					// anyway. Any exception from Abort is swallowed.
					int ctr = 100;
					while (killFlag == 1)
					{
						System.Threading.Thread.Sleep(1);
						if (--ctr == 0)
							break;
					}
					// Kill thread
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

		public bool SendPacket(MotSmokePacket packet)
		{
			byte[] bytes = packet.ToBytes();

			if (bytes == null)
				return false;
			// The port is cleared before the write, so GetResponse starts reading from bytes that
			// arrive after this request.
			ClearBuffer();
			return SendBytes(bytes);
		}

		/// <summary>
		/// Runs as a state machine. Step 0 waits for DLE. Step 1 expects STX, or treats NAK (0x15)
		/// as a refusal. Step 2 collects unstuffed bytes, counted by sum: the status and command, a
		/// length byte that sizes dataBytes, the data, then the CRC at sum == L+3, which must
		/// match. After a DLE, a second DLE is dropped as stuffing and ETX ends the frame at step
		/// 3. The first byte must arrive within 3 s and each later byte within 50 ms; otherwise the
		/// reply counts as a NAK.
		/// </summary>
		public MotSmokePacket GetResponse()
		{
			MotSmokePacket response = new MotSmokePacket();
			byte nextByte;
			byte sum = 0;
			int step = 0;
			byte isDle = 0;

			if (IsConnected() == false)
				return null;

			long endTicks = DateTime.Now.AddSeconds(3).Ticks;
			while (DateTime.Now.Ticks < endTicks)
			{
				if (IsConnected() == false)
					return null;
				if (Port.BytesToRead > 0)
				{
					nextByte = (byte)Port.ReadByte();
					endTicks = DateTime.Now.AddMilliseconds(50).Ticks;
					if (step == 0)
					{
						if (nextByte == 0x10)
							step++;
					}
					else if (step == 1)
					{
						if (nextByte == 0x02)
						{
							step++;
							sum = 0;
						}
						else if (nextByte == 0x15)
						{
							response.isNak = true;
							break;
						}
						else
						{
							// Invalid byte received, so reset response
							step = 0;
						}
					}
					else if (step == 2)
					{
						// If the last byte was a DLE, then only accept a DLE or ETX byte
						if (isDle != 0)
						{
							if (nextByte == 0x03)
							{
								step = 3;
								break;
							}
							else
								isDle = 0;
						}
						else
						{
							if (nextByte == 0x10)
								isDle = 1;

							if (sum == 0)
							{
								response.status = (MotSmokeStatus)nextByte;
								response.data.cmd = (MotSmokeCommand)nextByte;
							}
							else if (sum == 1)
							{
								response.data.dataBytes = new byte[nextByte];
							}
							else if (sum - 2 < response.data.Length)
							{
								response.data.dataBytes[sum - 2] = nextByte;
							}
							sum++;
							if (sum == response.data.Length + 3)
							{
								response.crc = nextByte;
								if (response.crc != response.data.CalculateCRC())
								{
									response.isNak = true;
									break;
								}
							}
							else if (sum == response.data.Length + 4)
							{
								// If the last byte is not a DLE, then we have not received an ETX - NAK
								if (nextByte != 0x10)
								{
									response.isNak = true;
									break;
								}
							}
						}
					}
				}
			}
			// A reply that did not end with DLE ETX counts as a NAK.
			if (step < 3)
				response.isNak = true;
			return response;
		}

		/// <summary>
		/// True only for a clean reply whose status has CARD_PRESENT set and INVALID_CARD clear.
		/// False if the port is not connected.
		/// </summary>
		public bool CheckConnectivity()
		{
			MotSmokePacket request = new MotSmokePacket(MotSmokeCommand.PRESENCE_CHECK, null);
			MotSmokePacket response;
			int count = 0;
			bool result = false;

			if (IsConnected() == false)
				return false;
			while (true)
			{
				SendPacket(request);
				response = GetResponse();
				if (response != null && response.isNak == false)
					break;
				if (count >= 3)
					break;
				count++;
				Thread.Sleep(50);
			}
			if (response != null && response.isNak == false &&
				(response.status & MotSmokeStatus.CARD_PRESENT) == MotSmokeStatus.CARD_PRESENT &&
				(response.status & MotSmokeStatus.INVALID_CARD) != MotSmokeStatus.INVALID_CARD)
			{
				result = true;
			}
			return result;
		}

		/// <summary>
		/// Sends a read request with equipment type 1. Returns null after four failed tries.
		/// </summary>
		public MotSmokeVehDetail ReadVehicleInfo(string vehicleRego)
		{
			MotSmokeVehDetail result = new MotSmokeVehDetail();
			MotSmokePacket request = MotSmokePacket.MakeReadPacket(1, vehicleRego);
			MotSmokePacket response;
			int count = 0;

			while (true)
			{
				SendPacket(request);
				response = GetResponse();
				if (response != null && response.isNak == false)
					break;
				if (count >= 3)
					return null;
				count++;
				Thread.Sleep(50);
			}
			result.Parse(response);
			return result;
		}

		/// <summary>
		/// Same exchange as ReadVehicleInfo, but with equipment type 3.
		/// </summary>
		public MotSmokeTestParam ReadTestParam(string vehicleRego)
		{
			MotSmokeTestParam result = new MotSmokeTestParam();
			MotSmokePacket request = MotSmokePacket.MakeReadPacket(3, vehicleRego);
			MotSmokePacket response;
			int count = 0;

			while (true)
			{
				SendPacket(request);
				response = GetResponse();
				if (response != null && response.isNak == false)
					break;
				if (count >= 3)
					return null;
				count++;
				Thread.Sleep(50);
			}
			result.Parse(response);
			return result;
		}

		/// <summary>
		/// Success means only that a non-NAK reply came back; its contents are not checked.
		/// </summary>
		public bool SendTestData(GasTestType test)
		{
			MotSmokePacket request = MotSmokePacket.MakeTestPacket(test);
			MotSmokePacket response;
			int count = 0;

			if (request == null)
				return false;
			while (true)
			{
				SendPacket(request);
				response = GetResponse();
				if (response != null && response.isNak == false)
					break;
				if (count >= 3)
					return false;
				count++;
				Thread.Sleep(50);
			}
			return true;
		}


		public void ClearTestData()
		{
			SetNewTest(null);
		}

		/// <summary>
		/// The test object is not stored; only the TESTDATA_AVAIL flag follows whether it is null.
		/// </summary>
		public void SetNewTest(GasTestType test)
		{
			statusCode &= ~MotStatusCode.TESTDATA_AVAIL;
			if (test != null)
				statusCode |= MotStatusCode.TESTDATA_AVAIL;
		}



		/// <summary>
		/// Disconnects first, then sets killFlag so the listener loop ends before StopListening
		/// waits and aborts it.
		/// </summary>
		public override void Close()
		{
			Disconnect();
			killFlag = 1;
			StopListening();
		}

		public MotStatusCode StatusCode
		{
			get
			{
				// ABORT_REQ is always hidden from callers. ERROR is added only when what remains
				// is exactly one of the four error codes. For example, TIMEOUT_ERR alone gets
				// ERROR, but TIMEOUT_ERR together with TESTDATA_AVAIL does not.
				MotStatusCode ret = statusCode;
				ret &= ~MotStatusCode.ABORT_REQ;
				if (ret == MotStatusCode.TIMEOUT_ERR ||
					ret == MotStatusCode.PARITY_ERR ||
					ret == MotStatusCode.LENGTH_ERR ||
					ret == MotStatusCode.CHECKSUM_ERR)
				{
					ret |= MotStatusCode.ERROR;
				}
				return ret;
			}
		}

		/// <summary>
		/// Does no I/O. It polls every millisecond until killFlag is nonzero, then sets it to 1.
		/// </summary>
		private void ListenThreadFunc()
		{
			while (killFlag == 0)
			{
				System.Threading.Thread.Sleep(1);
			}
			killFlag = 1;
		}


	}
}
