/*
 * Packed forms of the version information request (opcode, type) and reply (opcode, result,
 * 15-byte value), which xcmp_msg_ver_info fills and sends.
 */
using System;
namespace XnlXcmpDevice
{
	public class xcmp_msg_ver_info_request_t
	{
		public const byte message_size = 3;
		public ushort opcode { get; set; }
		public byte type { get; set; }

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, type);

			return temp_Array;
		}
	}

	public class xcmp_msg_ver_info_reply_t
	{
		/// <summary>
		/// 2 + 1 + VER_INFO_MAX_DATA (15) = 18. The value is copied in at offset 3, so an array
		/// longer than 15 makes CopyTo throw.
		/// </summary>
		public const byte message_size = 18;
		public ushort opcode { get; set; }
		public byte result { get; set; }
		public byte[] value = new byte[xcmp_msg_ver_info.VER_INFO_MAX_DATA];

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, result);
			value.CopyTo(temp_Array, 3);

			return temp_Array;
		}
	}
}
