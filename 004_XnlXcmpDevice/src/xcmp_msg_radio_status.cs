/*
 * Sends a radio status request and parses its reply. The request is the 3-byte
 * opcode-plus-condition message, sent as an XNL request. The reply parser reads as many of result,
 * condition and status as the message length covers, then passes them to
 * xcmp_config.received_xcmp_radio_status_reply.
 */
using System;
using accyUtils;
namespace XnlXcmpDevice {
	public class xcmp_msg_radio_status {
		/* XCMP Message Opcodes and Payload Sizes */
		/* Command ID's */
		const ushort XCMP_MSG_OPCODE_REQUEST_RADIO_STATUS = 0x000E;
		public const ushort XCMP_MSG_OPCODE_REPLY_RADIO_STATUS = 0x800e;
		/* Radio status message */
		const byte MIN_RADIO_STATUS_REPLY_LENGTH = 3; /* OpCode(2) + Status(1) */
		const byte RADIO_STATUS_REPLY_WITH_CONDITION = 4;
		/// <summary>
		/// These thresholds include the 2 opcode bytes: 3 carries only the result, 4 adds the
		/// condition, and 5 or more adds the status.
		/// </summary>
		const byte RADIO_STATUS_WITH_OPTIONAL_FIELD_MIN_LENGTH = 5;

		public static success_failure_t xcmp_msg_radio_status_request(byte condition)
		{
			/* Variables */
			success_failure_t status = success_failure_t.FAILURE; /* return variable */

			try {
				var xcmpRadioStatus = new xcmp_msg_radio_status_request_t();
				byte xcmp_msg_size = xcmp_msg_radio_status_request_t.message_size; /* Radio status request has only 1 data field */

				xcmpRadioStatus.opcode = XCMP_MSG_OPCODE_REQUEST_RADIO_STATUS;
				xcmpRadioStatus.condition = condition;

				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_REQUEST, xcmpRadioStatus.ToByteArray(), xcmp_msg_size);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_rx_radio_status_reply(ushort xcmp_payload)
		{
			var status = success_failure_t.SUCCESS;
			try {
				var xcmp_radio_status_info = new xcmp_msg_radio_status_reply_t();

				// init part
				if (xcmp_payload >= MIN_RADIO_STATUS_REPLY_LENGTH) {
					xcmp_radio_status_info.result = xcmp_config.xcmp_get_1byte();
					// Optional fields are read only when the length covers them. For a 4-byte
					// reply, condition is read, status stays 0, and bytes past the fifth are never
					// consumed.
					if (xcmp_payload >= RADIO_STATUS_REPLY_WITH_CONDITION) {
						xcmp_radio_status_info.condition = xcmp_config.xcmp_get_1byte();
						if (xcmp_payload >= RADIO_STATUS_WITH_OPTIONAL_FIELD_MIN_LENGTH) {
							xcmp_radio_status_info.status = xcmp_config.xcmp_get_1byte();
						}
					}
					// Called for every reply of at least 3 bytes, so the handler sees zero for any
					// optional field that was absent.
					xcmp_config.received_xcmp_radio_status_reply(xcmp_radio_status_info);
				} else { //invalid message condition
					// A reply under 3 bytes returns FAILURE with nothing read.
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
