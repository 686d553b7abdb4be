/*
 * Builds the replies sent back for an XCMP request that is not supported or was invalid. Both
 * methods turn the request opcode into its reply form by OR-ing in xcmp.XCMP_MSG_OPCODE_REPLY.
 * They write it high byte first into payload[0..1], put the matching result code in payload[2],
 * and send the payload with the XNL_UNSUPPORTED_REQ message type.
 */
using System;
using accyUtils;
namespace XnlXcmpDevice
{
	public class xcmp_msg_unsupported_req
	{
		public static success_failure_t xcmp_msg_send_unsupported_xcmp_msg_reply(ushort unsupported_xcmp_opcode)
		{
			/* Variables */
			success_failure_t status = success_failure_t.FAILURE; /* return variable */

			try {
				byte[] payload = new byte[xcmp.UNSUPPORTED_MSG_REPLY_XCMP_PAYLOAD];
				unsupported_xcmp_opcode |= xcmp.XCMP_MSG_OPCODE_REPLY; /* changing Request Opcode to Reply */
				// Split by hand, high byte first: 0x840B becomes 0x84, 0x0B. The array length from
				// xcmp.UNSUPPORTED_MSG_REPLY_XCMP_PAYLOAD must be at least 3 for these writes.
				payload[0] = (byte)(unsupported_xcmp_opcode >> 8);
				payload[1] = (byte)(unsupported_xcmp_opcode);
				payload[2] = xcmp.UNSUPPORTED_MSG_REPLY_RESULT_CODE;
				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_UNSUPPORTED_REQ, payload, xcmp.UNSUPPORTED_MSG_REPLY_XCMP_PAYLOAD);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_send_invalid_xcmp_msg_reply(ushort invalid_xcmp_parameter)
		{
			/* Variables */
			success_failure_t status = success_failure_t.FAILURE; /* return variable */

			try {
				byte[] payload = new byte[xcmp.INVALID_MSG_REPLY_XCMP_PAYLOAD];
				// The value is treated as an opcode, exactly as in the unsupported reply. Only the
				// result code and the payload length constant differ.
				invalid_xcmp_parameter |= xcmp.XCMP_MSG_OPCODE_REPLY; /* changing Request Opcode to Reply */
				payload[0] = (byte)(invalid_xcmp_parameter >> 8);
				payload[1] = (byte)(invalid_xcmp_parameter);
				payload[2] = xcmp.INVALID_MSG_REPLY_RESULT_CODE;
				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_UNSUPPORTED_REQ, payload, xcmp.INVALID_MSG_REPLY_XCMP_PAYLOAD);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}
	}
}
