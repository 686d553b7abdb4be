/*
 * Builds and sends XCMP data messages over an established XNL link, either to the master address
 * or to an accessory address the caller gives. Each call refuses to send unless the link state is
 * XCMP_OVER_XNL_MESSAGING and, when acks are enabled, no earlier message is still waiting for its
 * ack. It fills a header from shared xnl_device.device fields, advancing the shared flag and
 * transaction counters. xnl_config then lays header and payload into the shared transmit array,
 * which is sent. With acks enabled the frame is also saved for retry, the ack timer is restarted,
 * and is_ack_pending stays set until something else clears it.
 */
using System;

namespace XnlXcmpDevice
{
    public class xnl_msg_data_msg
    {
        /// <summary>
        /// Returns SUCCESS once the frame is handed to xnl_send_msg. Returns FAILURE when the link
        /// is not in messaging state, an ack is outstanding, or any step throws, in which case the
        /// exception is logged. payload_length, not the length of payload_data_ptr, sets both the
        /// header length field and how much is buffered.
        /// </summary>
        public static success_failure_t xnl_tx_data_msg(byte msg_type, byte[] payload_data_ptr, ushort payload_length)
        {
            try
            {
                xnl_header_t hdr = new xnl_header_t();
                if (xnl_states_t.XCMP_OVER_XNL_MESSAGING != xnl_device.device.state)
                {
                    return success_failure_t.FAILURE;
                }

                // With acks enabled only one message may be in flight, so a second send is
                // rejected at once and the caller has to try again later.
                if (true == xnl_device.device.is_ack_feature_enabled)
                {
                    if(true == xnl_device.device.is_ack_pending)
                    {
                        return success_failure_t.FAILURE;
                    }
                }

                /* Update XNL header */
                hdr.opcode = xnl_device.XNL_DATA_MSG_OPCODE_000B;                  /* Opcode */
                hdr.protocol_id = xnl_device.XNL_PROTO_XCMP;     /* Protocol ID */
     
                /* Tx flag reset if it exceeded 7 */
                if (xnl_device.device.tx_flag > xnl_device.XNL_MAX_FLAG_COUNT)
                {
                    xnl_device.device.tx_flag = 0;
                }

                // An unsupported-request answer echoes the flag of the message being answered and
                // leaves tx_flag unchanged.
                if (xnl_device.XNL_UNSUPPORTED_REQ == msg_type)
                {
                    hdr.xnl_flags = xnl_device.device.rx_flag;                          /* Flags */
                }
                else
                {
                    hdr.xnl_flags = xnl_device.device.tx_flag++;                          /* Flags */
                }
                
                hdr.destination_address = xnl_device.device.master_address;             /* Destination address */
                hdr.source_address = xnl_device.device.address;                         /* Source address */

                /* Update Transaction ID */
                if (xnl_device.XNL_DATA_MSG_BRDCST == msg_type
                    ||xnl_device.XNL_DATA_MSG_REQUEST == msg_type)
                {
                    hdr.transaction_id = (ushort)((xnl_device.device.tx_transaction_id_base << 8)
                                                    | xnl_device.device.transaction_id_counter++);
                }
                else
                {
                    // Every other type is treated as an answer: it reuses the received transaction
                    // ID and goes back to src_address when one was recorded, otherwise to the
                    // master.
                    hdr.transaction_id = xnl_device.device.rx_transaction_id;           /* Transaction ID */
                    if(0 != xnl_device.device.src_address)
                    {
                        hdr.destination_address = xnl_device.device.src_address;
                    }
                    // Clearing src_address means a recorded sender applies to one answer only.
                    xnl_device.device.src_address = 0;
                }

                hdr.payload_length = payload_length;                                    /* Payload length */


                /* Update Tx Buffer before transmit*/
                xnl_config.xnl_tx_buffer(hdr.ToByteArray(), (ushort)xnl_device.XNL_HEADER_SIZE, payload_data_ptr, payload_length);

                if (true == xnl_device.device.is_ack_feature_enabled)
                {
                    if (!xnl_device.device.is_ack_pending)
                    {
                        xnl_device.device.is_ack_pending = true;

                        // The retry size is header plus payload_length, the same span copied into
                        // the retry buffer, so a resend repeats this exact frame, including its
                        // flag and transaction ID.
                        xnl_device.device.retry_message_size
                            = (ushort)((ushort)xnl_device.XNL_HEADER_SIZE + payload_length);

                        xnl_config.xnl_tx_copy_to_retry_buffer(xnl_device.xnl_transmit_array_glb.ToArray(),
                                            (ushort)(xnl_device.XNL_HEADER_SIZE + payload_length));
                       
                        // Cancelling before scheduling restarts the ack timer from its full value;
                        // on expiry xnl_timers routes it to xnl_timer_data_msg_ack_expiry.
                        xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_ACK_TIMER);
                        xnl_config.xnl_schedule_timer(xnl_config.XNL_MSG_ACK_TIMER, xnl_config.XNL_MSG_ACK_TIMER_VALUE);
                    }
                }

                /* Transmit the XNL Data Message */
                xnl_config.xnl_send_msg(xnl_device.device, xnl_device.xnl_transmit_array_glb, (ushort)(xnl_device.xnl_transmit_array_glb.Count));

                return success_failure_t.SUCCESS;
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                return success_failure_t.FAILURE;
            }
        }
        /// <summary>
        /// Follows the same steps as xnl_tx_data_msg, but messages this side starts go to
        /// accy_xnl_address instead of the master, while answers still prefer a recorded
        /// src_address. It shares the same flag, transaction and ack state, so its sends and those
        /// of xnl_tx_data_msg advance one common set of counters and block each other while an ack
        /// is pending.
        /// </summary>
        public static success_failure_t xnl_tx_data_msg_to_accy(byte msg_type, byte[] payload_data_ptr, ushort payload_length, ushort accy_xnl_address )
        {
            try
            {
                xnl_header_t hdr = new xnl_header_t();
                if (xnl_states_t.XCMP_OVER_XNL_MESSAGING != xnl_device.device.state)
                {
                    return success_failure_t.FAILURE;
                }

                if (true == xnl_device.device.is_ack_feature_enabled)
                {
                    if (true == xnl_device.device.is_ack_pending)
                    {
                        return success_failure_t.FAILURE;
                    }
                }

                /* Update XNL header */
                hdr.opcode = xnl_device.XNL_DATA_MSG_OPCODE_000B;                  /* Opcode */
                hdr.protocol_id = xnl_device.XNL_PROTO_XCMP;     /* Protocol ID */

                /* Tx flag reset if it exceeded 7 */
                if (xnl_device.device.tx_flag > xnl_device.XNL_MAX_FLAG_COUNT)
                {
                    xnl_device.device.tx_flag = 0;
                }

                if (xnl_device.XNL_UNSUPPORTED_REQ == msg_type)
                {
                    hdr.xnl_flags = xnl_device.device.rx_flag;                          /* Flags */
                }
                else
                {
                    hdr.xnl_flags = xnl_device.device.tx_flag++;                          /* Flags */
                }

                hdr.destination_address = accy_xnl_address;                             /* Destination address */
                hdr.source_address = xnl_device.device.address;                         /* Source address */

                /* Update Transaction ID */
                if (xnl_device.XNL_DATA_MSG_BRDCST == msg_type
                   || xnl_device.XNL_DATA_MSG_REQUEST == msg_type)
                {
                    hdr.transaction_id = (ushort)((xnl_device.device.tx_transaction_id_base << 8)
                                                    | xnl_device.device.transaction_id_counter++);
                }
                else
                {
                    hdr.transaction_id = xnl_device.device.rx_transaction_id;           /* Transaction ID */
                    if (0 != xnl_device.device.src_address)
                    {
                        hdr.destination_address = xnl_device.device.src_address;
                    }
                    xnl_device.device.src_address = 0;
                }

                hdr.payload_length = payload_length;                                    /* Payload length */


                /* Update Tx Buffer before transmit*/
                xnl_config.xnl_tx_buffer(hdr.ToByteArray(), (ushort)xnl_device.XNL_HEADER_SIZE, payload_data_ptr, payload_length);

                if (true == xnl_device.device.is_ack_feature_enabled)
                {
                    if (!xnl_device.device.is_ack_pending)
                    {
                        xnl_device.device.is_ack_pending = true;

                        xnl_device.device.retry_message_size
                            = (ushort)((ushort)xnl_device.XNL_HEADER_SIZE + payload_length);

                        xnl_config.xnl_tx_copy_to_retry_buffer(xnl_device.xnl_transmit_array_glb.ToArray(),
                                            (ushort)(xnl_device.XNL_HEADER_SIZE + payload_length));

                        xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_ACK_TIMER);
                        xnl_config.xnl_schedule_timer(xnl_config.XNL_MSG_ACK_TIMER, xnl_config.XNL_MSG_ACK_TIMER_VALUE);
                    }
                }

                /* Transmit the XNL Data Message */
                xnl_config.xnl_send_msg(xnl_device.device, xnl_device.xnl_transmit_array_glb, (ushort)(xnl_device.xnl_transmit_array_glb.Count));

                return success_failure_t.SUCCESS;
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                return success_failure_t.FAILURE;
            }
        }
    }
}
