/*
 * Layouts of the volume control request and reply. The reply carries the same attenuator, function
 * and volume fields as the request, shifted one byte later by the result byte after the opcode.
 */
using accyUtils;
namespace XnlXcmpDevice {
	public class xcmp_msg_volume_ctrl_request_msg_t
	{
		/// <summary>
		/// Equals message_size: with volume data included, the length is the full six bytes of
		/// opcode (2), attenuator number (2), function and volume data.
		/// </summary>
		public const byte INCLUDE_VOLUME_DATA_SIZE = 0x06;
		public ushort opcode { get; set; }
		public ushort attenuator_no { get; set; }
		public byte function { get; set; }
		public byte volume_data { get; set; }

		public const byte message_size = 6;

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			AccyUtils.writeUInt16(temp_Array, 0, opcode);
			AccyUtils.writeUInt16(temp_Array, 2, attenuator_no);
			AccyUtils.writeByte(temp_Array, 4, function);
			AccyUtils.writeByte(temp_Array, 5, volume_data);

			return temp_Array;
		}
	}

	public class xcmp_msg_volume_ctrl_reply_msg_t
	{
		/// <summary>
		/// Seven bytes: opcode, result at 2, attenuator number at 3 to 4, function at 5, volume
		/// data at 6.
		/// </summary>
		public const byte INCLUDE_VOLUME_DATA_SIZE = 0x07;
		public ushort opcode { get; set; }
		public byte result { get; set; }
		public ushort attenuator_no { get; set; }
		public byte function { get; set; }
		public byte volume_data { get; set; }

		public const byte message_size = 7;
		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			AccyUtils.writeUInt16(temp_Array, 0, opcode);
			AccyUtils.writeByte(temp_Array, 2, result);
			AccyUtils.writeUInt16(temp_Array, 3, attenuator_no);
			AccyUtils.writeByte(temp_Array, 5, function);
			AccyUtils.writeByte(temp_Array, 6, volume_data);

			return temp_Array;
		}
	}
}
