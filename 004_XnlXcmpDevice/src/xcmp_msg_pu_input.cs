/*
 * Constants, plus the send and receive paths, for the physical user input broadcast. The broadcast
 * reports a button or switch by source, type, id and a state within a min/max range. The send path
 * fills an xcmp_msg_pui_broadcast_t and broadcasts all 9 of its bytes. The receive path reads the
 * same seven fields after the opcode, in wire order, and passes them to
 * xcmp_config.received_xcmp_pui_bcast.
 */
using System;
using accyUtils;
namespace XnlXcmpDevice {
	public class xcmp_msg_pu_input {
		public const ushort XCMP_MSG_OPCODE_BROADCAST_PU_INPUT = 0xB405;

		/* Byte Position of Source */
		public const byte XCMP_MSG_PUI_SOURCE_CONTROL_HEAD = 0x00;
		public const byte XCMP_MSG_PUI_SOURCE_AT_KEYBOARD = 0x1;

		/* Type Masks describing button use-case and type */
		public const byte XCMP_MSG_PUI_TYPE_MOMENTARY_BUTTON = 0x0;
		public const byte XCMP_MSG_PUI_TYPE_EXTERNAL_SWITCH = 0x01;
		public const byte XCMP_MSG_PUI_TYPE_RELATIVE_STATIC_SWITCH = 0x02;
		public const byte XCMP_MSG_PUI_TYPE_ABSOLUTE_STATIC_SWITCH = 0x03;

		/* XCMP IDs */
		public const ushort PUI_ID_PTT_BUTTON = 0x01;
		public const ushort PUI_ID_ROTATORY_VOLUME = 0x02;
		public const ushort PUI_ID_ROTARY_CHANNEL = 0x04;
		/* Portable Specific */
		public const ushort PUI_ID_PORTABLE_SIDE_TOP = 96;
		public const ushort PUI_ID_PORTABLE_SIDE_MIDDLE = 97;
		public const ushort PUI_ID_PORTABLE_SIDE_BUTTON = 98;
		/* Accessory Specific */
		public const ushort PUI_ID_ACCY_NO_DOT = 144;
		public const ushort PUI_ID_ACCY_1_DOT = 145;
		public const ushort PUI_ID_ACCY_2_DOT = 146;
		/* Orange button */
		public const ushort PUI_ID_PORTABLE_ORANGE = 148;
		public const ushort PUI_ID_ACCY_ORANGE = 151;
		/* Secure PUI IDs */
		public const ushort PUI_ID_SAI_RX_CAPABILITY = 218;
		public const ushort PUI_ID_SAI_TX_CAPABILITY = 219;

		/* XCMP IDs temporarily used for volume ctrl API */
		public const ushort PUI_ID_VOL_UP = 80;
		public const ushort PUI_ID_VOL_DOWN = 81;

		/// <summary>
		/// The button state range matches the release (0) and press (1) values below.
		/// </summary>
		public const byte XCMP_MSG_PUI_BUTTON_STATE_MAX = 1;
		public const byte XCMP_MSG_PUI_BUTTON_STATE_MIN = 0;

		public const byte XCMP_MSG_PUI_ABS_STATIC_SWITCH_STATE_MIN = 0;
		/// <summary>
		/// An absolute static switch uses the full byte range.
		/// </summary>
		public const byte XCMP_MSG_PUI_ABS_STATIC_SWITCH_STATE_MAX = 255;

		public const byte XCMP_MSG_PUI_STATE_MOMENTARY_BUTTON_RELEASE = 0x00;
		public const byte XCMP_MSG_PUI_STATE_MOMENTARY_BUTTON_PRESS = 0x01;

		/// <summary>
		/// The polarity is inverted: 0 means capable and 1 means not capable.
		/// </summary>
		public const byte SAI_FEATURE_CAPABLE = 0;
		public const byte SAI_FEATURE_NOT_CAPABLE = 1;

		/// <summary>
		/// Opcode (2) + source (1) + type (1) + id (2) + state, min and max (1 each) = 9.
		/// </summary>
		public const byte XCMP_MSG_PUI_BCAST_SIZE = 9;

		/// <summary>
		/// Every input is reported as coming from the control head, with a minimum state of 0.
		/// Callers supply the id, type, current state and top of the range. For example, a pressed
		/// momentary button is state 1 with state_max 1.
		/// </summary>
		success_failure_t xcmp_msg_tx_physical_user_input_broadcast(ushort puInputID, button_types_t type, byte puInputState, byte state_max)
		{
			success_failure_t status = success_failure_t.FAILURE;

			try {
				var xcmpPUI = new xcmp_msg_pui_broadcast_t();
				byte xcmp_msg_size = XCMP_MSG_PUI_BCAST_SIZE;
				xcmpPUI.opcode = XCMP_MSG_OPCODE_BROADCAST_PU_INPUT;
				xcmpPUI.source = XCMP_MSG_PUI_SOURCE_CONTROL_HEAD;
				xcmpPUI.type = (byte)type;
				xcmpPUI.id = puInputID;
				xcmpPUI.state = puInputState;
				xcmpPUI.state_min = 0;
				xcmpPUI.state_max = state_max;

				// Sent as a broadcast with the fixed 9-byte length, so every field is always
				// transmitted. An exception is logged and returns FAILURE.
				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_BRDCST, xcmpPUI.ToByteArray(), xcmp_msg_size);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_rx_physical_user_input_bcast(ushort xcmp_payload)
		{
			var status = success_failure_t.SUCCESS;
			try {
				var xcmp_phy_user_input_info = new xcmp_msg_pui_broadcast_t();

				// init part
				if (xcmp_payload >= XCMP_MSG_PUI_BCAST_SIZE) {
					// The id is the only two-byte read. Keep the order source, type, id, state,
					// min, max, because each call consumes the next bytes of the message.
					xcmp_phy_user_input_info.source = xcmp_config.xcmp_get_1byte();
					xcmp_phy_user_input_info.type = xcmp_config.xcmp_get_1byte();
					xcmp_phy_user_input_info.id = xcmp_config.xcmp_get_2bytes();
					xcmp_phy_user_input_info.state = xcmp_config.xcmp_get_1byte();
					xcmp_phy_user_input_info.state_min = xcmp_config.xcmp_get_1byte();
					xcmp_phy_user_input_info.state_max = xcmp_config.xcmp_get_1byte();
					xcmp_config.received_xcmp_pui_bcast(xcmp_phy_user_input_info);
				} else { //invalid message condition
					// Too short: nothing is read, the handler is not called, and FAILURE is
					// returned.
					status = success_failure_t.FAILURE;
				}
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}
	} /* End of Class xcmp-... */
}
