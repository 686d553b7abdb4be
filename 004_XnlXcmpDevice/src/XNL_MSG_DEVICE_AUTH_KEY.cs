/*
 * Sends the XNL control-protocol request for an authentication key to the master address, as a
 * header-only frame whose source address, flags and transaction ID are all zero. The header passes
 * through xnl_tx_buffer into the shared transmit array, which xnl_send_msg then sends. Exceptions
 * are only logged, so the caller gets no result.
 */
using System;

namespace XnlXcmpDevice
{
    public class xnl_msg_device_auth_key
    {
        public static void xnl_tx_device_auth_key_request_msg()
        {
            try
            {
                /* Update XNL header */
                xnl_header_t hdr = new xnl_header_t();
                hdr.opcode = xnl_device.XNL_DEVICE_AUTH_KEY_REQUEST_OPCODE_0004;       /* Opcode */
                hdr.protocol_id = xnl_device.XNL_PROTO_XNL_CTRL;                   /* Protocol ID */
                hdr.xnl_flags = 0;                                                          /* Flags */
                hdr.destination_address = xnl_device.device.master_address;                 /* Destination address */
                // A zero source is sent here, whereas the connection request uses
                // temp_xnl_dev_address.
                hdr.source_address = 0;                                                     /* Source address */
                hdr.transaction_id = 0;                                                     /* Transaction ID */
                hdr.payload_length = 0;                                                     /* Payload length */


                /* Update Tx Buffer before transmit*/
                xnl_config.xnl_tx_buffer(hdr.ToByteArray(), (ushort)xnl_device.XNL_HEADER_SIZE, null, 0);

                /* Tx the XNL query message */
                xnl_config.xnl_send_msg(xnl_device.device, xnl_device.xnl_transmit_array_glb, (ushort)(xnl_device.xnl_transmit_array_glb.Count));
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
    }
}
