/*
 * Tone control constants, plus the request sender and the reply and broadcast parsers. The sender
 * packs a 14-byte xcmp_msg_tone_control_request_t but reports only the 6 header bytes as the
 * length unless a specific-tone spec is attached. The parsers read fields in wire order through
 * xcmp_config and pass the filled structures to received_xcmp_tone_control_reply or
 * received_xcmp_tone_control_bcast.
 */
using System;
using accyUtils;
namespace XnlXcmpDevice {
	public class xcmp_msg_tone_ctrl {
		/* Opcodes and Payload Sizes */
		public const ushort XCMP_MSG_OPCODE_REQUEST_TONE_CNTRL = 0x0409;
		public const ushort XCMP_MSG_OPCODE_REPLY_TONE_CNTRL = 0x8409;
		public const ushort XCMP_MSG_OPCODE_BROADCAST_TONE_CNTRL = 0xB409;

		public const byte XCMP_MSG_TONE_CTRL_REPLY_EXPECTED_MSG_SIZE = 7;
		public const byte XCMP_MSG_TONE_CTRL_BCAST_MIN_MSG_SIZE = 6; /* Opcode(2) + Ctrl(1) + Tone Id(2) + Vol Ctrl(1) */
		public const byte XCMP_MSG_TONE_REQUEST_SIZE = 6; /* Opcode(2) + Ctrl(1) + Tone Id(2) + Vol Ctrl(1) */
		/// <summary>
		/// The number of spec bytes after the 6-byte header. 6 + 8 gives the 14 (0x0E) of a full
		/// broadcast, and of a request that carries a spec.
		/// </summary>
		public const byte SPECIFIC_TONE_ARRAY_LENGTH = 0x08;

		/* Available only in Broadcast message */
		public const byte XCMP_MSG_TONE_CTRL_BCAST_FULL_MSG_SIZE = 0x0E;

		/* Tone Identifiers */
		public const ushort ALL_TONES = 0xFFFF;
		/// <summary>
		/// Tone id 0 selects a specific tone, which is the only case where the sender attaches
		/// tone_spec.
		/// </summary>
		public const ushort SPECIFIC_TONE = 0x0000;
		public const ushort VOL_SET_TONE_ID = 0x27;
		public const ushort PORTABLE_VOL_SET_TONE_ID = 0x35;

		/* Tone control -> Volume control */
		public const byte XCMP_MSG_TONE_CURRENT_VOL_CTRL = 0x0;
		public const byte XCMP_MSG_TONE_VOICE_VOL_CTRL = 0x1;
		public const byte XCMP_MSG_TONE_MAX_VOL_CTRL = 0x2;

		/* Tone Control - Tone selector values */
		public const byte XCMP_MSG_TONE_CTRL_STOP = 0x0;
		public const byte XCMP_MSG_TONE_CTRL_START = 0x1;
		public const byte XCMP_MSG_TONE_CTRL_DISABLE = 0x2;
		public const byte XCMP_MSG_TONE_CTRL_ENABLE = 0x3;

		/* Tone Control Result*/
		public const byte XCMP_MSG_TONE_CTRL_SUCCESS = 0x0;
		public const byte XCMP_MSG_TONE_CTRL_FAILURE = 0x1;
		/**
		* Request Tone Control message
		*/
		success_failure_t xcmp_msg_tx_tone_cntlr_request(byte toneControl, ushort tone_id, byte tone_vol_ctrl, byte[] tone_spec)
		{
			/* Variables */
			success_failure_t status = success_failure_t.FAILURE; /* return variable */

			try {
				var xcmpToneCntrl = new xcmp_msg_tone_control_request_t();
				// The length starts at 6 and becomes 14 only after the eight spec bytes are
				// copied. ToByteArray always returns 14 bytes, and this length is passed with it.
				byte xcmp_msg_size = XCMP_MSG_TONE_REQUEST_SIZE;
				byte j = 0;

				xcmpToneCntrl.opcode = XCMP_MSG_OPCODE_REQUEST_TONE_CNTRL;
				xcmpToneCntrl.tone_ctrl = toneControl;
				xcmpToneCntrl.tone_id = tone_id;
				xcmpToneCntrl.tone_vol_ctrl = tone_vol_ctrl;

				// Exactly eight bytes are read from tone_spec, so it needs at least eight
				// elements; a shorter array throws, is logged and returns FAILURE. For any other
				// tone id, or a null spec, 6 bytes are sent and tone_specs stays zero.
				if (xcmpToneCntrl.tone_id == SPECIFIC_TONE && tone_spec != null) {
					for (j = 0; j < SPECIFIC_TONE_ARRAY_LENGTH; j++, xcmp_msg_size++) {
						xcmpToneCntrl.tone_specs[j] = tone_spec[j];
					}
				}

				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_REQUEST, xcmpToneCntrl.ToByteArray(), xcmp_msg_size);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_rx_tone_control_reply(ushort xcmp_payload)
		{
			var status = success_failure_t.SUCCESS;
			try {
				var xcmp_tone_ctrl_info = new xcmp_msg_tone_control_reply_t();

				// init part
				if (xcmp_payload >= XCMP_MSG_TONE_CTRL_REPLY_EXPECTED_MSG_SIZE) {
					// Needs all 7 bytes: opcode (2), result (1), tone identifier (2) and duration
					// (2). Shorter replies return FAILURE without reading.
					xcmp_tone_ctrl_info.result = xcmp_config.xcmp_get_1byte();
					xcmp_tone_ctrl_info.tone_identifier = xcmp_config.xcmp_get_2bytes();
					xcmp_tone_ctrl_info.duration = xcmp_config.xcmp_get_2bytes();
					xcmp_config.received_xcmp_tone_control_reply(xcmp_tone_ctrl_info);
				} else { //invalid message condition
					status = success_failure_t.FAILURE;
				}
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_rx_tone_control_bcast(ushort xcmp_payload)
		{
			var status = success_failure_t.SUCCESS;
			try {
				var xcmp_tone_ctrl_bcast_info = new xcmp_msg_tone_control_broadcast_t();

				// init part
				if (xcmp_payload >= XCMP_MSG_TONE_CTRL_BCAST_MIN_MSG_SIZE)
				{
					xcmp_tone_ctrl_bcast_info.tone_ctrl = xcmp_config.xcmp_get_1byte();
					xcmp_tone_ctrl_bcast_info.tone_id = xcmp_config.xcmp_get_2bytes();
					xcmp_tone_ctrl_bcast_info.tone_vol_ctrl = xcmp_config.xcmp_get_1byte();
					// Only a start command carries the 8 spec bytes. For other commands, any extra
					// bytes are left unread.
					if (xcmp_tone_ctrl_bcast_info.tone_ctrl == XCMP_MSG_TONE_CTRL_START) {
						// A start broadcast shorter than 14 bytes sets FAILURE after the first
						// four fields were already consumed, and the handler is then skipped. For
						// example, a 10-byte start broadcast fails here.
						if (xcmp_payload >= XCMP_MSG_TONE_CTRL_BCAST_FULL_MSG_SIZE) {
							for (byte i = 0; i < SPECIFIC_TONE_ARRAY_LENGTH; i++) {
								xcmp_tone_ctrl_bcast_info.tone_specs[i] = xcmp_config.xcmp_get_1byte();
							}
						} else {
							status = success_failure_t.FAILURE;
						}
					}
					// The handler runs only if neither length check failed.
					if (status != success_failure_t.FAILURE)
					{ // no failure encountered
						xcmp_config.received_xcmp_tone_control_bcast(xcmp_tone_ctrl_bcast_info);
					}
				}
				else
				{ //invalid message condition
					status = success_failure_t.FAILURE;
				}
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}
	}
}
