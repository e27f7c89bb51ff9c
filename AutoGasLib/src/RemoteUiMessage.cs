/*
 * Holds one remote UI prompt: its style, a sequence number, a selection byte, message and response
 * payloads, and float/int answers kept only locally. Parse reads a frame in field order, with the
 * message and response parsers advancing a shared position, and ToEntryBytes writes an entry back.
 */
using System;

namespace AutoGasLib
{
	public class RemoteUiMessage
	{
		public UIStyle style;
		public ushort sequenceNo;
		public UIMsg message;
		public UIResp response;
		public byte selection;
		public bool isResponseGiven;

		private float respFloat;
		private int respInt;

		/// <summary>
		/// 生成空指令
		/// </summary>
		public RemoteUiMessage()
		{
			Clear();
		}

		public void Clear()
		{
			style = UIStyle.None;
			sequenceNo = 0;
			selection = 0;
			message = new UIMsg();
			response = new UIResp();
			isResponseGiven = false;
			respFloat = 0f;
			respInt = 0;
		}

		/// <summary>
		/// 解析指令
		/// </summary>
		public static RemoteUiMessage Parse(byte[] buffer, int offset, int length)
		{
			int pos = offset;
			RemoteUiMessage res = new RemoteUiMessage
			{
				style = (UIStyle)buffer[pos++],
				sequenceNo = buffer[pos]
			};
			// The sequence number is little-endian, so bytes 0x34 then 0x12 give 0x1234.
			res.sequenceNo |= (ushort)(buffer[pos + 1] << 8);
			pos += 2;
			res.selection = buffer[pos++];
			res.message.Parse(buffer, ref pos, length);
			res.response.Parse(buffer, ref pos, length);
			// A freshly parsed prompt always starts unanswered.
			res.isResponseGiven = false;
			return res;
		}

		/// <summary>
		/// 收集为条目形式
		/// </summary>
		public byte[] ToEntryBytes()
		{
			// Six header bytes, the response, and a trailing zero; a 4-byte response gives 11
			// bytes.
			int length = response.Length + 7;
			byte[] res = new byte[length];
			int pos = 0;
			res[pos++] = 1;
			res[pos++] = (byte)(sequenceNo & 0xff);
			res[pos++] = (byte)((sequenceNo >> 8) & 0xff);
			res[pos++] = (byte)style;
			res[pos++] = (byte)selection;
			// This length counts the response plus the trailing zero byte.
			res[pos++] = (byte)(response.Length + 1);
			Array.Copy(response.Binary, 0, res, pos, response.Length);
			pos += response.Length;
			res[pos++] = 0;
			return res;
		}

		#region 应答判断函数
		public RemoteUiNumeric NumBox
		{
			get
			{
				// Built anew on each read from the current style and response.
				return new RemoteUiNumeric(style, response);
			}
		}
		#endregion

		#region 应答读写函数
		public float FloatResponse
		{
			get
			{
				return respFloat;
			}
			set
			{
				respFloat = value;
			}
		}

		public int IntResponse
		{
			get
			{
				return respInt;
			}
			set
			{
				respInt = value;
			}
		}
		#endregion
	}
}
