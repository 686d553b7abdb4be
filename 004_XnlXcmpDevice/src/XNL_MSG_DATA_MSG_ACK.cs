/*
 * Sends an empty XCMP acknowledgement for the last received data message, echoing its flag and
 * transaction ID from the shared device record. It goes to the recorded src_address when that is
 * nonzero, otherwise to the master address. Unlike the data senders, it has no link-state check
 * and touches neither the ack-pending state nor the tx counters.
 */
using System;

namespace XnlXcmpDevice
{
    public class xnl_msg_data_msg_ack
    {
        public static void xnl_tx_data_msg_ack()
        {
            try
            {
                /* Update XNL header */
                xnl_header_t hdr = new xnl_header_t();
                hdr.opcode = xnl_device.XNL_DATA_MSG_ACK_OPCODE_000C;          /* Opcode */
                hdr.protocol_id = xnl_device.XNL_PROTO_XCMP; /* Protocol ID */
                hdr.xnl_flags = xnl_device.device.rx_flag;                          /* Flags */

                hdr.destination_address = xnl_device.device.master_address;         /* Destination address */
                hdr.source_address = xnl_device.device.address;                     /* Source address */
                hdr.transaction_id = xnl_device.device.rx_transaction_id;           /* Transaction ID */
                hdr.payload_length = 0;                                             /* Payload length */
                // src_address is read but not cleared here, so a data answer sent afterward can
                // still go back to the same sender.
                if (0 != xnl_device.device.src_address)
                {
                    hdr.destination_address = xnl_device.device.src_address;
                }

                /* Update Tx Buffer before transmit*/
                xnl_config.xnl_tx_buffer(hdr.ToByteArray(), (ushort)xnl_device.XNL_HEADER_SIZE, null, 0);

                /* Transmit the XNL Data Msg ack */
                xnl_config.xnl_send_msg(xnl_device.device, xnl_device.xnl_transmit_array_glb, (ushort)(xnl_device.xnl_transmit_array_glb.Count));
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
    }
}
