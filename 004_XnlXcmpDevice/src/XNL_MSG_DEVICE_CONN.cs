/*
 * Builds the XNL device connection request, whose payload carries an authentication value
 * transformed by a keyed mixing routine. xnl_tx_device_conn_request_msg first runs
 * xnl_encrypt_auth_key. That routine reads two 32-bit words from
 * xnl_device.unencrypted_auth_value_array_glb, mixes them over 32 rounds, writes the results back
 * into that array and splits them into four 16-bit halves. Those halves fill payload bytes 4 to 11
 * after four fixed leading bytes. The frame is sent from the temporary device address to the
 * master through the shared transmit array.
 */
using System;

namespace XnlXcmpDevice
{
    public class xnl_msg_device_conn
    {
        /// <summary>
        /// Each round adds delta to a running counter, then updates one word from shifted copies of
        /// the other (left by 4, right by 5) plus fixed addends and the counter, all XORed
        /// together. Arithmetic wraps modulo 2^32 because every value is UInt32. The output holds
        /// the high and then the low 16 bits of the first word in [0] and [1], then those of the
        /// second word in [2] and [3], so encrypted_value needs at least four elements.
        /// </summary>
        static void xnl_encrypt_auth_key(ushort[] encrypted_value)
        {
            try
            {
                UInt32 encrypt_value_0 = 0;
                UInt32 encrypt_value_1 = 0;
                UInt32 counter = 0;
                UInt32 delta = 0x790AB771;
                UInt32 max_cycle_count = 32;
                UInt32 addend_0 = 0x5A96301D;
                UInt32 addend_1 = 0x0CF2AA55;
                UInt32 addend_2 = 0xBF936CC6;
                UInt32 addend_3 = 0xBD5ECD5B;

                encrypt_value_0 = xnl_device.unencrypted_auth_value_array_glb[0];
                encrypt_value_1 = xnl_device.unencrypted_auth_value_array_glb[1];

                // The post-decrement makes the loop run exactly 32 times: the test sees 32 down to
                // 1 and stops at 0.
                while (max_cycle_count-- != 0)
                {
                    counter += delta;
                    encrypt_value_0 +=
                    ((encrypt_value_1 << 4) + addend_0) ^
                    (encrypt_value_1 + counter) ^
                    ((encrypt_value_1 >> 5) + addend_1);
                    encrypt_value_1 +=
                    ((encrypt_value_0 << 4) + addend_2) ^
                    (encrypt_value_0 + counter) ^
                    ((encrypt_value_0 >> 5) + addend_3);
                }
                // Writing back leaves the transformed words in the global array, so a second call
                // transforms the previous output, not the original input.
                xnl_device.unencrypted_auth_value_array_glb[0] = encrypt_value_0;
                xnl_device.unencrypted_auth_value_array_glb[1] = encrypt_value_1;
                encrypted_value[0] = (ushort)((encrypt_value_0 >> 8) >> 8);
                // Shifting left 16 drops the high half and shifting right 16 brings the low half
                // down, so 0x12345678 gives 0x5678 here, while the line above gives 0x1234.
                encrypted_value[1] = (ushort)(((encrypt_value_0 << 8) << 8) >> 8 >> 8);
                encrypted_value[2] = (ushort)((encrypt_value_1 >> 8) >> 8);
                encrypted_value[3] = (ushort)(((encrypt_value_1 << 8) << 8) >> 8 >> 8);

            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        public static void xnl_tx_device_conn_request_msg()
        {
            try
            {
                ushort[] encrypted_value = new ushort[4];
                // XNL_DEVICE_CONN_REQUEST_PAYLOAD must be at least 12 for the writes below. A
                // smaller value throws, which is caught and logged, and nothing is sent.
                byte[] encrypted_payload = new byte[xnl_device.XNL_DEVICE_CONN_REQUEST_PAYLOAD];
                /* Update XNL header */
                xnl_header_t hdr = new xnl_header_t();

                xnl_encrypt_auth_key(encrypted_value);

                hdr.opcode = xnl_device.XNL_DEVICE_CONN_REQUEST_OPCODE_0006;               /* Opcode */
                hdr.protocol_id = xnl_device.XNL_PROTO_XNL_CTRL;                   /* Protocol ID */
                hdr.xnl_flags = 8;                                                          /* Flags */
                hdr.destination_address = xnl_device.device.master_address;                 /* Destination address */
                hdr.source_address = xnl_device.temp_xnl_dev_address;                       /* Source address */
                hdr.transaction_id = 0;                                                     /* Transaction ID */
                hdr.payload_length = xnl_device.XNL_DEVICE_CONN_REQUEST_PAYLOAD;           /* Payload length */

                /* Update the connect request payload with the encrypted authentication value */
                encrypted_payload[0] = (byte)0x00;
                encrypted_payload[1] = (byte)0x00;
                encrypted_payload[2] = (byte)0x09;
                encrypted_payload[3] = (byte)0x00;
                // Each 16-bit half is written high byte first, so 0xABCD becomes 0xAB followed by
                // 0xCD.
                encrypted_payload[4] = (byte)((encrypted_value[0] & 0xff00) >> 8);
                encrypted_payload[5] = (byte)(encrypted_value[0] & 0x00ff);
                encrypted_payload[6] = (byte)((encrypted_value[1] & 0xff00) >> 8);
                encrypted_payload[7] = (byte)(encrypted_value[1] & 0x00ff);
                encrypted_payload[8] = (byte)((encrypted_value[2] & 0xff00) >> 8);
                encrypted_payload[9] = (byte)(encrypted_value[2] & 0x00ff);
                encrypted_payload[10] = (byte)((encrypted_value[3] & 0xff00) >> 8);
                encrypted_payload[11] = (byte)(encrypted_value[3] & 0x00ff);

                /* Update Tx Buffer before transmit*/
                xnl_config.xnl_tx_buffer(hdr.ToByteArray(), (ushort)xnl_device.XNL_HEADER_SIZE, encrypted_payload, hdr.payload_length);

                /* Transmit the XNL Device connection request message */
                xnl_config.xnl_send_msg(xnl_device.device, xnl_device.xnl_transmit_array_glb, (ushort)(xnl_device.xnl_transmit_array_glb.Count));
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
    }
}
