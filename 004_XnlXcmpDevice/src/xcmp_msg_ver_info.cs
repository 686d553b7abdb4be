/*
 * Handles version information in both directions: it parses an incoming request and sends its
 * reply, and it sends a request and parses the reply. Incoming messages are read byte by byte
 * through xcmp_config and handed to received_xcmp_ver_info_req or received_xcmp_ver_info_reply.
 * Outgoing ones fill the classes in xcmp_msg_ver_info_msg and pass their arrays to
 * xnl_tx_data_msg, with a length counted up as fields are added.
 */
using System;
using accyUtils;
namespace XnlXcmpDevice
{
	public class xcmp_msg_ver_info {
		/* XCMP Message Opcodes and Payload Sizes */
		public const ushort XCMP_MSG_OPCODE_REQUEST_VERSION_INFO = 0x000f;
		public const ushort XCMP_MSG_OPCODE_REPLY_VERSION_INFO = 0x800F;

		public const byte VERSION_HOST_FW = 0;
		const byte VERSION_DEVICE_TYPE = 0x6A;
		/// <summary>
		/// The two terminator bytes, a space (32) then a NUL (0), that the reply sender appends
		/// after the value.
		/// </summary>
		const byte XCMP_MSG_VERSION_INFO_TERMINTOR_SIZE = 2;
		const byte XCMP_MSG_VERSION_INFO_REPLY_SPACE = 32;
		const byte XCMP_MSG_VERSION_INFO_REPLY_NUL = 0;

		const byte MIN_VER_INFO_MSG_SIZE = 3; /* Opcode(2) + Type(1)^ */

		/* Maximum payload supported currently */
		public const byte VER_INFO_MAX_DATA = 15;

		public static success_failure_t xcmp_msg_rx_version_info_request(ushort xcmp_payload)
		{
			var status = success_failure_t.SUCCESS;
			try {
				var xcmp_ver_info = new xcmp_msg_ver_info_request_t();

				// init part
				if (xcmp_payload >= MIN_VER_INFO_MSG_SIZE) {
					// Only the type byte is read; any further bytes of the request are ignored.
					xcmp_ver_info.type = xcmp_config.xcmp_get_1byte();
					xcmp_config.received_xcmp_ver_info_req(xcmp_ver_info);
				} else { //invalid message condition
					// A request shorter than 3 bytes goes to received_invalid_xcmp_msg with the
					// request opcode. The method still returns SUCCESS, because status is never
					// changed here.
					xcmp_config.received_invalid_xcmp_msg(xcmp_msg_ver_info.XCMP_MSG_OPCODE_REQUEST_VERSION_INFO);
				}
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_tx_version_info_reply(byte result, byte[] value, byte size)
		{
			var status = success_failure_t.FAILURE;
			try {
				var xcmpVersionInfo = new xcmp_msg_ver_info_reply_t();
				// The length starts at opcode plus result (3) and grows by one for each value byte
				// and each terminator byte.
				byte xcmp_msg_size = MIN_VER_INFO_MSG_SIZE;

				xcmpVersionInfo.opcode = XCMP_MSG_OPCODE_REPLY_VERSION_INFO;
				xcmpVersionInfo.result = result;
				// A null value sends only opcode and result, 3 bytes, with no terminator.
				if (value != null) {
					// At most 13 value bytes are copied so the space and NUL fit in the 15-byte
					// value array. Size 20 copies 13 bytes and sends 18; size 5 sends 3 + 5 + 2 =
					// 10.
					if (size > (VER_INFO_MAX_DATA - 2)) {
						for (byte i = 0; i < (VER_INFO_MAX_DATA - 2); i++, xcmp_msg_size++) {
							xcmpVersionInfo.value[i] = value[i];
						}
					} else {
						for (byte j = 0; j < size; j++, xcmp_msg_size++) {
							xcmpVersionInfo.value[j] = value[j];
						}
					}
					// The post-increment yields the old length, so subtracting 3 gives the next
					// free value index. After 5 value bytes, the space goes to value[5] and the
					// NUL to value[6].
					xcmpVersionInfo.value[xcmp_msg_size++ - MIN_VER_INFO_MSG_SIZE] = XCMP_MSG_VERSION_INFO_REPLY_SPACE;
					xcmpVersionInfo.value[xcmp_msg_size++ - MIN_VER_INFO_MSG_SIZE] = XCMP_MSG_VERSION_INFO_REPLY_NUL;
				}
				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_REPLY, xcmpVersionInfo.ToByteArray(), xcmp_msg_size);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_rx_version_info_reply(ushort xcmp_payload)
		{
			var status = success_failure_t.SUCCESS;
			try {
				var xcmp_ver_info = new xcmp_msg_ver_info_reply_t();
				byte msgValueSize = 0;

				// init part
				if (xcmp_payload >= MIN_VER_INFO_MSG_SIZE)
				{
					xcmp_ver_info.result = xcmp_config.xcmp_get_1byte();
					if (xcmp_payload > MIN_VER_INFO_MSG_SIZE) {
						// Value bytes are read up to the message length minus 3, but never more
						// than 15. A 10-byte reply yields 7 value bytes; a 25-byte reply stops at
						// 15 and leaves the rest unread. msgValueSize carries that count to the
						// handler.
						for (msgValueSize = 0; msgValueSize < (xcmp_payload - MIN_VER_INFO_MSG_SIZE); msgValueSize++) {
							if (msgValueSize >= VER_INFO_MAX_DATA) {
								break; //limit exceeded
							}
							xcmp_ver_info.value[msgValueSize] = xcmp_config.xcmp_get_1byte();
						}
					}
					xcmp_config.received_xcmp_ver_info_reply(xcmp_ver_info, msgValueSize);
				} else {
					status = success_failure_t.FAILURE;
				}
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}

		public static success_failure_t xcmp_msg_tx_version_info_request(byte type)
		{
			/* Variables */
			success_failure_t status = success_failure_t.FAILURE; /* return variable */

			try {
				var xcmpVersionInfo = new xcmp_msg_ver_info_request_t();
				// The request is always sent as all 3 bytes.
				byte xcmp_msg_size = MIN_VER_INFO_MSG_SIZE;

				xcmpVersionInfo.opcode = XCMP_MSG_OPCODE_REQUEST_VERSION_INFO;
				xcmpVersionInfo.type = type;
				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_REQUEST, xcmpVersionInfo.ToByteArray(), xcmp_msg_size);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}
	}
}
