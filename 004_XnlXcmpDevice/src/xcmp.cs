using System;
using System.Collections.Generic;
using XnlXcmpDevice.cSource.xnl_machine;
using static XnlXcmpDevice.cSource.Xnl_machine.device_implementations.xnl_device.device;

namespace XnlXcmpDevice
{
    /// <summary>
    /// Static entry points that parse one received XCMP payload at a time from a shared queue,
    /// chosen by the current handshake state in xnl_device.device.xcmp_state.
    /// </summary>
    public class xcmp
    {
        /* XCMP Message Masks and Static Values */
        public const UInt16 XCMP_MSG_OPCODE_REPLY = 0x8000;
        /// <summary>
        /// Any opcode with none of the top four bits set is treated as a request; only those are
        /// recorded as unsupported, while unknown replies and broadcasts just return XCMP_FAILURE.
        /// </summary>
        public const UInt16 XCMP_MSG_REQUEST_OPCODE_MASK = 0xF000;
        public const byte UNSUPPORTED_MSG_REPLY_XCMP_PAYLOAD = 0x03;
        public const byte UNSUPPORTED_MSG_REPLY_RESULT_CODE = 0x03; /* 0x03 == XNL_MSG_RESULT_CODE_UNSUPPORTED */
        public const byte INVALID_MSG_REPLY_XCMP_PAYLOAD = 0x03;
        public const byte INVALID_MSG_REPLY_RESULT_CODE = 0x04; /* 0x04 == XNL_MSG_RESULT_CODE_INVALID */

        /// <summary>
        /// Holds the queue being parsed so the xcmp_config byte readers can reach it. It is set on
        /// entry and reset to null on every exit path, so the readers only work during a call to
        /// one of the process methods.
        /// </summary>
        public static Queue<byte> ptr_to_xcmp_payload_glb;




        /*
        * xcmp_process_init() parses the first 2 bytes of the supplied XCMP message, which are the opcode.
        * This function provides a hook to the application layer to provide handling for the various opcodes.
        * If the application needs to generate a reply to be sent back to the host application, the application
        * can do so by calling xnl_device.xnl_send_reply().
        * Each unsupported opcode handled will cause this driver to generate an "unsupported request" reply message.
        * RETURN VALUE: XCMP_SUCCESS, XCMP_FAILURE, XCMP_UNSUPPORTED_REQ
        */
        public static xcmp_return_value_t xcmp_process_init(Queue<byte> payload_data_ptr, ushort payload_length)
        {
            // Starts as failure, so an exception caught below, or a state with no case here,
            // returns XCMP_FAILURE.
            xcmp_return_value_t status = xcmp_return_value_t.XCMP_FAILURE;
            ptr_to_xcmp_payload_glb = payload_data_ptr;
            // The opcode takes the first two bytes, high byte first. For example, bytes B4 00 give
            // 0xB400.
            UInt16 opcode = 0;
            byte status_type = 0;

            try
            {
                /* validate length */
                if (payload_length >= 2)
                {
                    // This read removes two bytes from the queue, so the handlers below see the
                    // payload that follows the opcode, while payload_length still counts those two
                    // bytes.
                    opcode = xcmp_config.xcmp_get_2bytes();
                }
                else
                {
                    /* Failed.  There aren't enough bytes for a valid XCMP message */
                    ptr_to_xcmp_payload_glb = null;
                    // The global is cleared before this early return so a later reader cannot
                    // dequeue from a payload that has already been rejected.
                    return xcmp_return_value_t.XCMP_FAILURE;
                }

                // Only the start-up states are handled here. In any other state status stays
                // XCMP_FAILURE and the queue is left unread.
                switch (xnl_device.device.xcmp_state)
                {
                    // In IDLE as well as while waiting, a device-init status broadcast restarts
                    // the handshake, and any other opcode is reported as unsupported without being
                    // recorded.
                    case xcmp_states_t.XCMP_IDLE:
                    case xcmp_states_t.WAITING_FOR_XCMP_DEVINIT:
                        switch (opcode)
                        {
                            case xcmp_msg_dev_init_status.XCMP_MSG_OPCODE_BROADCAST_DEVICE_INITIALIZATION_STATUS:
                                // The minimum-size check covers the fixed fields that the
                                // device-init handler reads before its descriptor.
                                if (payload_length >= xcmp_msg_dev_init_status.XCMP_DEVINIT_MSG_MIN_SIZE_CHK)
                                {
                                    // The handler returns success_failure_t, and that value is
                                    // cast straight to xcmp_return_value_t. This only works while
                                    // both enums give success the same number.
                                    status = (xcmp_return_value_t)xcmp_msg_dev_init_status.xcmp_msg_rx_wait_device_init(payload_length);

                                    // Only a STATUS-type init message gets the announcement reply
                                    // and moves the state on. Other init types leave the state
                                    // unchanged.
                                    if (status == xcmp_return_value_t.XCMP_SUCCESS)
                                    {
                                        /* Data's all valid, so send the applicable response. */
                                        xcmp_config.xcmp_msg_app_tx_devinitsts_status();

                                        /* Proceed to the next state once we've received and replied to the XCMP_MSG_OPCODE_BROADCAST_DEVICE_INITIALIZATION_STATUS broadcast. */
                                        xnl_device.device.xcmp_state = xcmp_states_t.WAITING_FOR_XCMP_DEVINIT_DONE;
                                    }
                                }
                                else
                                {
                                    /* Received a message that didn't meet the min size check. */
                                    status = xcmp_return_value_t.XCMP_FAILURE;
                                }
                                break;

                            default:
                                status = xcmp_return_value_t.XCMP_UNSUPPORTED_REQ;
                                break;
                        }
                        break;


                    // In this state, an init-status broadcast is read for COMPLETE, which ends the
                    // handshake, or UPDATE, which is stored but keeps the wait going.
                    case xcmp_states_t.WAITING_FOR_XCMP_DEVINIT_DONE:
                        switch (opcode)
                        {
                            case xcmp_msg_dev_init_status.XCMP_MSG_OPCODE_BROADCAST_DEVICE_INITIALIZATION_STATUS:
                                if (payload_length >= xcmp_msg_dev_init_status.XCMP_DEVINIT_MSG_MIN_SIZE_CHK)
                                {
                                    /* If we're here, we received a XCMP_DEVINIT_TYPE_STATUS message , so now wait for the XCMP_DEVINIT_TYPE_COMPLETE message. */
                                    status_type = xcmp_msg_dev_init_status.xcmp_msg_rx_device_init_done(payload_length);

                                    // The returned byte is the init type read after discarding
                                    // four bytes. On an exception inside the reader it is 0, which
                                    // is neither COMPLETE nor UPDATE, so the message counts as a
                                    // failure.
                                    if (status_type == xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_TYPE_COMPLETE)
                                    {
                                        /* Success - we're now ready to move on! */
                                        status = xcmp_return_value_t.XCMP_SUCCESS;
                                        // Going back to IDLE sends later messages through
                                        // xcmp_process_message's full opcode table.
                                        xnl_device.device.xcmp_state = xcmp_states_t.XCMP_IDLE;
                                        // Authentication is marked complete only here, after the
                                        // device sends COMPLETE.
                                        xnl_device.device.is_xcmp_authentication_complete = true;
                                    }
                                    else if (status_type == xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_TYPE_UPDATE)
                                    {
                                        /* ignoring updates */
                                        status = xcmp_return_value_t.XCMP_SUCCESS;
                                    }
                                    else
                                    {
                                        /* Received a status type that wasn't expected. */
                                        status = xcmp_return_value_t.XCMP_FAILURE;
                                    }
                                }
                                else
                                {
                                    /* Received a message that didn't meet the min size check. */
                                    status = xcmp_return_value_t.XCMP_FAILURE;
                                }
                                break;

                            default:
                                status = xcmp_return_value_t.XCMP_UNSUPPORTED_REQ;
                                break;
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed. The status assigned before the throw is
                // returned.
                xnl_device.writeLog(ex.Message);
            }

            // The global is always released before returning, even after an exception.
            ptr_to_xcmp_payload_glb = null;
            return status;
        }

        /*
        * xcmp_process_message() parses the first 2 bytes of the supplied XCMP message, which are the opcode.
        * This function provides a hook to the application layer to provide handling for the various opcodes.
        * If the application needs to generate a reply to be sent back to the host application, the application
        * can do so by calling xnl_device.xnl_send_reply().
        * Each unsupported opcode handled will cause this driver to generate an "unsupported request" reply message.
        * RETURN VALUE: XCMP_SUCCESS, XCMP_FAILURE, XCMP_UNSUPPORTED_REQ
        */
        public static xcmp_return_value_t xcmp_process_message(Queue<byte> payload_data_ptr, ushort payload_length)
        {
            // Parses messages after start-up. Only IDLE dispatches to message handlers; in every
            // other state, requests are only recorded as unsupported.
            xcmp_return_value_t status = xcmp_return_value_t.XCMP_FAILURE;
            try
            {
                // The global is set inside the try, so the queue is in place before any byte
                // reader runs.
                ptr_to_xcmp_payload_glb = payload_data_ptr;
                UInt16 opcode = 0;
                switch (xnl_device.device.xcmp_state)
                {
                    case xcmp_states_t.XCMP_IDLE:
                        /* validate length */
                        if (payload_length >= 2)
                        {
                            opcode = xcmp_config.xcmp_get_2bytes();
                        }
                        else
                        {
                            /* Failed.  There aren't enough bytes for a valid XCMP message */
                            ptr_to_xcmp_payload_glb = null;
                            return xcmp_return_value_t.XCMP_FAILURE;
                        }
                        switch (opcode)
                        {
                            // The audio-filter reply and broadcast handlers update the stored
                            // audio profile value in xcmp_config.
                            case xcmp_msg_audio_filter.XCMP_MSG_OPCODE_REPLY_AUDIO_FILTER:
                                status = (xcmp_return_value_t)xcmp_msg_audio_filter.xcmp_msg_rx_audio_filter_reply(payload_length);
                                break;

                            case xcmp_msg_audio_filter.XCMP_MSG_OPCODE_BROADCAST_AUDIO_FILTER:
                                status = (xcmp_return_value_t)xcmp_msg_audio_filter.xcmp_msg_rx_audio_filter_broadcast(payload_length);
                                break;


                            // A version request is answered through
                            // xcmp_config.received_xcmp_ver_info_req, which sends the reply.
                            case xcmp_msg_ver_info.XCMP_MSG_OPCODE_REQUEST_VERSION_INFO:
                                status = (xcmp_return_value_t)xcmp_msg_ver_info.xcmp_msg_rx_version_info_request(payload_length);
                                break;

                            case xcmp_msg_ver_info.XCMP_MSG_OPCODE_REPLY_VERSION_INFO:
                                status = (xcmp_return_value_t)xcmp_msg_ver_info.xcmp_msg_rx_version_info_reply(payload_length);
                                break;

                            case xcmp_msg_radio_status.XCMP_MSG_OPCODE_REPLY_RADIO_STATUS:
                                status = (xcmp_return_value_t)xcmp_msg_radio_status.xcmp_msg_rx_radio_status_reply(payload_length);
                                break;

                            case xcmp_msg_vol_cntrl.XCMP_MSG_OPCODE_BROADCAST_VOL_CNTRL:
                                status = (xcmp_return_value_t)xcmp_msg_vol_cntrl.xcmp_msg_rx_volume_control_broadcast(payload_length);
                                break;

                            case xcmp_msg_vol_cntrl.XCMP_MSG_OPCODE_REPLY_VOL_CNTRL:
                                status = (xcmp_return_value_t)xcmp_msg_vol_cntrl.xcmp_msg_rx_volume_control_reply(payload_length);
                                break;

                            case xcmp_msg_tone_ctrl.XCMP_MSG_OPCODE_REPLY_TONE_CNTRL:
                                status = (xcmp_return_value_t)xcmp_msg_tone_ctrl.xcmp_msg_rx_tone_control_reply(payload_length);
                                break;

                            case xcmp_msg_tone_ctrl.XCMP_MSG_OPCODE_BROADCAST_TONE_CNTRL:
                                status = (xcmp_return_value_t)xcmp_msg_tone_ctrl.xcmp_msg_rx_tone_control_bcast(payload_length);
                                break;

                            case xcmp_msg_pu_input.XCMP_MSG_OPCODE_BROADCAST_PU_INPUT:
                                status = (xcmp_return_value_t)xcmp_msg_pu_input.xcmp_msg_rx_physical_user_input_bcast(payload_length);
                                break;

                            case xcmp_msg_mic_control.XCMP_MSG_OPCODE_BROADCAST_MIC_CONTROL:
                                status = (xcmp_return_value_t)xcmp_msg_mic_control.xcmp_msg_rx_mic_control_broadcast(payload_length);
                                break;

                            default:
                                // Request opcodes are recorded in xcmp_config.unsupported_opcode.
                                // The recording keeps only the most recent one and overwrites any
                                // earlier value.
                                if ((opcode & XCMP_MSG_REQUEST_OPCODE_MASK) == 0)
                                {
                                    /* We understand that the message they sent might have been valid, but we don't support it. */
                                    xcmp_config.received_xcmp_unsupported_msg(opcode);
                                    status = xcmp_return_value_t.XCMP_UNSUPPORTED_REQ;
                                }
                                else
                                {
                                    // Unknown replies and broadcasts are not recorded.
                                    status = xcmp_return_value_t.XCMP_FAILURE;
                                }
                                break;
                        }
                        break;
                    // Outside IDLE, for example during the handshake, no opcode is dispatched. The
                    // payload is only checked for a request opcode.
                    default:
                        {
                            /* validate length */
                            if (payload_length >= 2)
                            {
                                opcode = xcmp_config.xcmp_get_2bytes();
                            }
                            else
                            {
                                /* Failed.  There aren't enough bytes for a valid XCMP message */
                                ptr_to_xcmp_payload_glb = null;
                                return xcmp_return_value_t.XCMP_FAILURE;
                            }

                            if ((opcode & XCMP_MSG_REQUEST_OPCODE_MASK) == 0)
                            {
                                /* We understand that the message they sent might have been valid, but we don't support it. */
                                xcmp_config.received_xcmp_unsupported_msg(opcode);
                                status = xcmp_return_value_t.XCMP_UNSUPPORTED_REQ;
                            }
                            else
                            {
                                status = xcmp_return_value_t.XCMP_FAILURE;
                            }
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message);
            }

            // This runs after both the normal break and a caught exception, so the global is never
            // left pointing at a payload that has finished.
            ptr_to_xcmp_payload_glb = null;
            return status;
        }
    }
}
