/*
 * Splits a mic-type byte into its low and high nibbles, and parses an incoming mic control
 * broadcast. The parser reads four single bytes in wire order through xcmp_config. It hands the
 * filled xcmp_msg_mic_control_broadcast_t to xcmp_config.received_xcmp_mic_status_broadcast.
 */
using System;
using accyUtils;
namespace XnlXcmpDevice {
	/* MIC_TYPE BITFIELD */
	public class mic_type_t
	{
		/// <summary>
		/// The field types match the results of get_mic_type_bitfield and
		/// get_mic_selector_bitfield.
		/// </summary>
		public mic_type_bitfield_t mic_type_bitfield;
		public multi_mic_selector_t multi_mic_selector;
	}

	public class xcmp_msg_mic_control
	{
		public const ushort XCMP_MSG_OPCODE_REQUEST_MIC_CONTROL = 0x040E;
		public const ushort XCMP_MSG_OPCODE_REPLY_MIC_CONTROL = 0x840E;
		public const ushort XCMP_MSG_OPCODE_BROADCAST_MIC_CONTROL = 0xB40E;

		/* Masks used for extracting MIC_TYPE */
		public const byte MIC_CONTROL_BITFIELD_MASK = 0x0F;
		public const byte MULTI_MIC_SELECTOR_BITFIELD_MASK = 0xF0;

		public static mic_type_bitfield_t get_mic_type_bitfield(byte data)
		{
			// Keeps the low nibble: 0x35 gives 0x05.
			data &= MIC_CONTROL_BITFIELD_MASK;
			return (mic_type_bitfield_t)(data);
		}

		public static multi_mic_selector_t get_mic_selector_bitfield(byte data)
		{
			// Keeps the high nibble without shifting it down: 0x35 gives 0x30. Selector values are
			// therefore taken at their upper-nibble positions.
			data &= MULTI_MIC_SELECTOR_BITFIELD_MASK;
			return (multi_mic_selector_t)(data);
		}

		public const byte MIC_CONTROL_BCAST_MSG_SIZE = 6;

		public static success_failure_t xcmp_msg_rx_mic_control_broadcast(ushort xcmp_payload)
		{
			var status = success_failure_t.SUCCESS;
			try {
				var xcmp_mic_ctrl_info = new xcmp_msg_mic_control_broadcast_t();

				//init part
				if (xcmp_payload >= MIC_CONTROL_BCAST_MSG_SIZE)
				{
					// The size check counts the two opcode bytes, which are not read here, so 6
					// means four field bytes. The reads must keep this order, because each call
					// takes the next byte.
					xcmp_mic_ctrl_info.mic_cntrl_mic_type = xcmp_config.xcmp_get_1byte();
					xcmp_mic_ctrl_info.mic_cntrl_sig_type = (sig_type_t)(xcmp_config.xcmp_get_1byte());
					xcmp_mic_ctrl_info.mic_cntrl_mic_state = (mic_state_t)(xcmp_config.xcmp_get_1byte());
					xcmp_mic_ctrl_info.mic_cntrl_gain_factor = xcmp_config.xcmp_get_1byte();
					xcmp_config.received_xcmp_mic_status_broadcast(xcmp_mic_ctrl_info);
				} else { //invalid message condition
					// A short message returns FAILURE without reading anything or calling the
					// handler.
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
