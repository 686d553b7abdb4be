/*
 * Message classes for the XCMP messages that this namespace sends and parses. Each class holds its
 * fields as properties, and its ToByteArray packs them at fixed offsets into a new array of
 * message_size bytes. Two-byte fields are written with AccyUtils.writeUInt16 and single bytes with
 * writeByte, so multi-byte fields use whatever byte order that helper uses. Senders fill a class,
 * call ToByteArray and pass the array to xnl_msg_data_msg.xnl_tx_data_msg with a length that can
 * be smaller than message_size. Receivers fill the same classes field by field and hand them to
 * xcmp_config.
 */
using System;
using System.Collections.Generic;

namespace XnlXcmpDevice {
	public class xcmp_msg_loc_info_broadcast_t
	{
		/// <summary>
		/// Nine bytes: the opcode (2), then unit id, response type and payload type at offsets 2 to
		/// 4, then the 4-byte payload at offsets 5 to 8.
		/// </summary>
		public const byte message_size = 9;
		public ushort opcode { get; set; }
		public byte unit_id { get; set; }
		public byte loc_response_type { get; set; }
		public byte payload_type { get; set; }
		/// <summary>
		/// Sized by LOC_INFO_MAX_DATA so the copy at offset 5 in ToByteArray fills exactly bytes 5
		/// to 8. A longer array assigned here makes CopyTo throw, because the destination has only
		/// 9 bytes.
		/// </summary>
		public byte[] payload = new byte[xcmp_msg_location_info.LOC_INFO_MAX_DATA];

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, unit_id);
			accyUtils.AccyUtils.writeByte(temp_Array, 3, loc_response_type);
			accyUtils.AccyUtils.writeByte(temp_Array, 4, payload_type);
			payload.CopyTo(temp_Array, 5);

			return temp_Array;
		}
	}

	public class xcmp_msg_mic_control_broadcast_t
	{
		/// <summary>
		/// Six bytes: opcode, then mic type, signal type, mic state and gain factor at offsets 2 to
		/// 5. The two enum properties are cast to byte when written.
		/// </summary>
		public const byte message_size = 6;
		public ushort opcode { get; set; }
		public byte mic_cntrl_mic_type { get; set; }
		public sig_type_t mic_cntrl_sig_type { get; set; }
		public mic_state_t mic_cntrl_mic_state { get; set; }
		public byte mic_cntrl_gain_factor { get; set; }

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, mic_cntrl_mic_type);
			accyUtils.AccyUtils.writeByte(temp_Array, 3, (byte)mic_cntrl_sig_type);
			accyUtils.AccyUtils.writeByte(temp_Array, 4, (byte)mic_cntrl_mic_state);
			accyUtils.AccyUtils.writeByte(temp_Array, 5, mic_cntrl_gain_factor);
			return temp_Array;
		}
	}

	public class radio_mic_control_msg_t
	{
		/// <summary>
		/// Two bytes and no opcode: mic state at offset 0, mic type at offset 1.
		/// </summary>
		public const byte message_size = 2;
		public radio_mic_state_t radio_mic_state { get; set; }
		public radio_mic_type_t radio_mic_type { get; set; }

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeByte(temp_Array, 0, (byte)radio_mic_state);
			accyUtils.AccyUtils.writeByte(temp_Array, 1, (byte)radio_mic_type);
			return temp_Array;
		}
	}

	public class xcmp_msg_pui_broadcast_t
	{
		/// <summary>
		/// Layout: opcode at 0, source at 2, type at 3, the two-byte id at 4 to 5, then state,
		/// state_min and state_max at 6 to 8.
		/// </summary>
		public const byte message_size = 9;
		public ushort opcode { get; set; }
		public byte source { get; set; }
		public byte type { get; set; }
		public ushort id { get; set; }
		public byte state { get; set; }
		public byte state_min { get; set; }
		public byte state_max { get; set; }

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, source);
			accyUtils.AccyUtils.writeByte(temp_Array, 3, type);
			accyUtils.AccyUtils.writeUInt16(temp_Array, 4, id);
			accyUtils.AccyUtils.writeByte(temp_Array, 6, state);
			accyUtils.AccyUtils.writeByte(temp_Array, 7, state_min);
			accyUtils.AccyUtils.writeByte(temp_Array, 8, state_max);

			return temp_Array;
		}
	}

	public class xcmp_msg_radio_status_request_t
	{
		public const byte message_size = 3;
		public ushort opcode { get; set; }
		public byte condition { get; set; }

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, condition);
			return temp_Array;
		}
	}

	public class xcmp_msg_radio_status_reply_t
	{
		/// <summary>
		/// Opcode, then result, condition and status at offsets 2 to 4. The reply parser may fill
		/// only result, or only result and condition, which leaves the other fields at zero.
		/// </summary>
		public const byte message_size = 5;
		public ushort opcode { get; set; }
		public byte result { get; set; }
		public byte condition { get; set; }
		public byte status { get; set; }

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, result);
			accyUtils.AccyUtils.writeByte(temp_Array, 3, condition);
			accyUtils.AccyUtils.writeByte(temp_Array, 4, status);
			return temp_Array;
		}
	}

	public class xcmp_msg_tone_control_request_t
	{
		/// <summary>
		/// Fourteen bytes: a 6-byte header (opcode, control at 2, two-byte tone id at 3 to 4,
		/// volume control at 5) plus the 8 tone_specs bytes at 6 to 13. The sender may report only
		/// the first 6 as the message length.
		/// </summary>
		public const byte message_size = 14;
		public ushort opcode { get; set; }
		public byte tone_ctrl { get; set; }
		public ushort tone_id { get; set; }
		public byte tone_vol_ctrl { get; set; }
		public byte[] tone_specs = new byte[xcmp_msg_tone_ctrl.SPECIFIC_TONE_ARRAY_LENGTH];

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, tone_ctrl);
			accyUtils.AccyUtils.writeUInt16(temp_Array, 3, tone_id);
			accyUtils.AccyUtils.writeByte(temp_Array, 5, tone_vol_ctrl);
			tone_specs.CopyTo(temp_Array, 6);

			return temp_Array;
		}
	}

	public class xcmp_msg_tone_control_reply_t
	{
		/// <summary>
		/// Seven bytes: opcode, result at 2, tone identifier at 3 to 4, duration at 5 to 6.
		/// </summary>
		public const byte message_size = 7;
		public ushort opcode { get; set; }
		public byte result { get; set; }
		public ushort tone_identifier { get; set; }
		public ushort duration { get; set; }

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, result);
			accyUtils.AccyUtils.writeUInt16(temp_Array, 3, tone_identifier);
			accyUtils.AccyUtils.writeUInt16(temp_Array, 5, duration);
			return temp_Array;
		}
	}

	public class xcmp_msg_tone_control_broadcast_t
	{
		/// <summary>
		/// Same 14-byte layout as the tone control request. The broadcast parser fills tone_specs
		/// only for a start command.
		/// </summary>
		public const byte message_size = 14;
		public ushort opcode { get; set; }
		public byte tone_ctrl { get; set; }
		public ushort tone_id { get; set; }
		public byte tone_vol_ctrl { get; set; }
		public byte[] tone_specs = new byte[xcmp_msg_tone_ctrl.SPECIFIC_TONE_ARRAY_LENGTH];

		public byte[] ToByteArray() {
			var temp_Array = new byte[message_size];

			accyUtils.AccyUtils.writeUInt16(temp_Array, 0, opcode);
			accyUtils.AccyUtils.writeByte(temp_Array, 2, tone_ctrl);
			accyUtils.AccyUtils.writeUInt16(temp_Array, 3, tone_id);
			accyUtils.AccyUtils.writeByte(temp_Array, 5, tone_vol_ctrl);
			tone_specs.CopyTo(temp_Array, 6);

			return temp_Array;
		}
	}
}
