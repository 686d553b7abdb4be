/*
 * Sends the location information broadcast. xcmp_msg_tx_location_info_broadcast fills an
 * xcmp_msg_loc_info_broadcast_t and copies at most LOC_INFO_MAX_DATA payload bytes into it. It
 * then passes the 9-byte array to xnl_tx_data_msg as a broadcast, with a length of 5 plus the
 * number of bytes copied.
 */
using System;
using accyUtils;
namespace XnlXcmpDevice {
	public class xcmp_msg_location_info {
		/* XCMP Message Opcodes and Payload Sizes */
		/* Opcodes */
		public const ushort XCMP_MSG_OPCODE_REQUEST_LOCATION_INFO = 0x040B;
		/// <summary>
		/// The reply and broadcast opcodes are the request opcode with its upper bits set: 0x040B
		/// becomes 0x840B and 0xB40B.
		/// </summary>
		public const ushort XCMP_MSG_OPCODE_REPLY_LOCATION_INFO = 0x840B;
		public const ushort XCMP_MSG_OPCODE_BROADCAST_LOCATION_INFO = 0xB40B;

		/* Location Information broadcast message minimum size: Opcode (2) + Unit ID (1)
		 + Response type (1) + Payload Type (1) = 5 bytes */
		public const byte MIN_LOC_INFO_BCAST_SIZE = 5;

		/* Payload types */
		public const byte LOC_INFO_MAX_DATA = 4;

		private success_failure_t xcmp_msg_tx_location_info_broadcast(byte id, byte response_type, byte resp_payload_type, byte[] payload, byte payload_size)
		{
			/* Variables */
			success_failure_t status = success_failure_t.FAILURE; /* return variable */

			try {
				var xcmpLocInfo = new xcmp_msg_loc_info_broadcast_t();
				// The length starts at the 5 header bytes and grows by one for each payload byte
				// copied. A null payload sends only the header.
				byte xcmp_msg_size = MIN_LOC_INFO_BCAST_SIZE;
				byte i = 0;

				xcmpLocInfo.opcode = XCMP_MSG_OPCODE_BROADCAST_LOCATION_INFO;
				xcmpLocInfo.unit_id = id;
				xcmpLocInfo.loc_response_type = response_type;
				xcmpLocInfo.payload_type = resp_payload_type;
				if (payload != null) {
					// Longer payloads are cut to 4 bytes. With payload_size 7, payload[0..3] is
					// copied and 9 bytes are sent; with payload_size 2, 7 bytes are sent.
					if (payload_size > LOC_INFO_MAX_DATA) {
						for (i = 0; i < LOC_INFO_MAX_DATA; i++, xcmp_msg_size++)
						{
							xcmpLocInfo.payload[i] = payload[i];
						}
					}
					else {
						for (i = 0; i < payload_size; i++, xcmp_msg_size++)
						{
							xcmpLocInfo.payload[i] = payload[i];
						}
					}
				}

				status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_BRDCST, xcmpLocInfo.ToByteArray(), xcmp_msg_size);
			}
			catch (Exception ee) {
				xnl_device.writeLog(ee.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ee.StackTrace);
			}
			return status;
		}
	}
}
