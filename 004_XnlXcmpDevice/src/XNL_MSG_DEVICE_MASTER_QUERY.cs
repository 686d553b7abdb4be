/*
 * Sends the XNL control-protocol master query, a header-only frame whose address, flag and
 * transaction fields, including the destination, are all zero. The header passes through
 * xnl_tx_buffer into the shared transmit array and is sent with xnl_send_msg. Any exception is
 * logged and swallowed, so the caller cannot tell whether the frame went out.
 */
using System;

namespace XnlXcmpDevice
{
    public class xnl_msg_device_master_query
    {
        public static void xnl_tx_device_master_query_msg()
        {
            try
            {
                /* Update XNL header */
                xnl_header_t hdr = new xnl_header_t();
                hdr.opcode = xnl_device.XNL_DEVICE_MASTER_QUERY_OPCODE_0003;    /* Opcode */
                hdr.protocol_id = xnl_device.XNL_PROTO_XNL_CTRL;                   /* Protocol ID */
                hdr.xnl_flags = 0;                                                          /* Flags */
                // Unlike the auth key and connection requests, this frame does not read
                // master_address, so it can go out before a master address is known.
                hdr.destination_address = 0;                                                /* Destination address */
                hdr.source_address = 0;                                                     /* Source address */
                hdr.transaction_id = 0;                                                     /* Transaction ID */
                hdr.payload_length = 0;                                                     /* Payload length */


                /* Update Tx Buffer before transmit*/
                xnl_config.xnl_tx_buffer(hdr.ToByteArray(), (ushort)xnl_device.XNL_HEADER_SIZE, null, 0);

                /* Transmit the XNL query message */
                xnl_config.xnl_send_msg(xnl_device.device, xnl_device.xnl_transmit_array_glb, (ushort)(xnl_device.xnl_transmit_array_glb.Count));
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
    }
}
