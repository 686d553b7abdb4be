using System;
using static XnlXcmpDevice.cSource.Xnl_machine.device_implementations.xnl_device.device;


namespace XnlXcmpDevice
{

    /// <summary>
    /// Byte readers over the shared payload queue, plus the application hooks that the message
    /// parsers call once a message is decoded.
    /// </summary>
    public class xcmp_config
    {
        /* VERSION INFO RESPONSE CONSTANTS */
        public const byte FRSM_SW_VERSION_BUFFER_SIZE = 10;

        /* VERSION INFORMATION REPLY (XMCP) Messages Sizes */
        public const byte FRSM_SW_VER_XCMP_MES_SIZE = 14;
        /// <summary>
        /// 9 characters, counting one terminator after an 8-character short name.
        /// </summary>
        public const byte FRSM_HW_NAME_XCMP_MES_SIZE = 9 /* FMRP_SHORT_NAME_MAX_CHARACTERS + 1 */;
        public const byte FRSM_HW_VER_XCMP_MES_SIZE = 7;
        /// <summary>
        /// A version reply shorter than this has no version text, only result and type bytes.
        /// </summary>
        public const byte FRSM_INVALID_VER_REQ_MES_SIZE = 3;

        /* DEVINIT MESSAGE CONSTANTS */
        public const byte XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_SIZE = 6;

        /* Variables to track the most recent unsupported or invalid XCMP message that we received */
        public static UInt16 unsupported_opcode;
        /// <summary>
        /// Only the latest opcode is kept, and each new one overwrites it. It is set only through
        /// received_invalid_xcmp_msg.
        /// </summary>
        public static UInt16 invalid_msg_opcode;


        /* Global byte storing User Profile Memory value */
        private static byte profile_msg;

        /// <summary>
        /// Takes the next payload byte. It returns 0 instead of throwing when the queue is empty or
        /// null, so a short message reads as zeros and a log entry.
        /// </summary>
        public static byte xcmp_get_1byte()
        {
            try
            {
                // The lock is taken on the queue object itself. If the global is null, lock throws
                // and the catch returns 0.
                lock (xcmp.ptr_to_xcmp_payload_glb)
                {
                    return xcmp.ptr_to_xcmp_payload_glb.Dequeue();
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                return 0;
            }
        }

        /// <summary>
        /// Reads big-endian: the first byte becomes the high byte. For example, 0x84 then 0x51
        /// gives 0x8451.
        /// </summary>
        public static UInt16 xcmp_get_2bytes()
        {
            UInt16 ret = 0;
            try
            {
                ret = xcmp_get_1byte();
                ret <<= 8;
                ret |= xcmp_get_1byte();
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

            return ret;
        }

        /// <summary>
        /// Removes count bytes. If the queue runs dry partway through, the loop stops at the
        /// exception and the removal is only partial.
        /// </summary>
        public static void xcmp_discard_buffer_bytes(int count)
        {
            try
            {
                lock (xcmp.ptr_to_xcmp_payload_glb)
                {
                    for (int i = 0; i < count; i++)
                    {
                        xcmp.ptr_to_xcmp_payload_glb.Dequeue();
                    }
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Sends this accessory's STATUS announcement: no speaker, no mic, and a volume control.
        /// The descriptor is three ID/value pairs, six bytes in all.
        /// </summary>
        public static void xcmp_msg_app_tx_devinitsts_status()
        {
            var call_status = success_failure_t.FAILURE;
            try
            {
                // The array length must match XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_SIZE, which
                // is passed below as the descriptor size.
                byte[] dev_descriptor = new byte[XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_SIZE];

                dev_descriptor[0] = xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_ATTRIB_SPEAKER;    /* Attribute ID, */
                dev_descriptor[1] = xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_SPEAKER_NONE;  /* Attribute Value, */

                dev_descriptor[2] = xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_ATTRIB_MIC;   /* Attribute ID, */
                dev_descriptor[3] = xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_MIC_NONE;  /* Attribute Value, */

                dev_descriptor[4] = xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_ATTRIB_CONTROL_ID;       /* Attribute ID, */
                dev_descriptor[5] = xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_DEVICE_VALUE_VOLUME;   /* Attribute Value, */

                call_status = xcmp_msg_dev_init_status.xcmp_msg_tx_devinitsts_status(xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_VERSION_NUMBER,
                                                            xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_TYPE_STATUS,
                                                            xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_TYPE_EXTERNAL_MIC,
                                                            xcmp_msg_dev_init_status.XCMP_MSG_DEVICE_INIT_STATUS_DEVICE_STATUS_NO_ERRORS,
                                                            XCMP_MSG_DEVICE_INIT_STATUS_DESCRIPTOR_SIZE,
                                                            dev_descriptor);
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }


        /*
        * received_xcmp_volum_ctrl_reply is an example function for handling a volume control reply.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_volume_ctrl_reply(xcmp_msg_volume_ctrl_reply_msg_t vol_ctl_rep, UInt16 payload_length)
        {
            try
            {
                // Only successful replies are examined. Failed results are ignored.
                if (vol_ctl_rep.result == (byte)xcmp_reply_result_t.REPLY_SUCCESS)
                {
                    switch (vol_ctl_rep.function)
                    {
                        case xcmp_msg_vol_cntrl.XCMP_MSG_VOL_CTRL_FUNC_REPLY_VOLUME:
                            // A GET_VOLUME reply carries its volume only when the payload is at
                            // least 7 bytes long.
                            if (payload_length >= xcmp_msg_vol_cntrl.INCLUDE_VOLUME_DATA_SIZE)
                            {
                            }
                            break;

                        case (byte)xcmp_msg_volume_ctrl_function_t.INCREMENT:
                        case (byte)xcmp_msg_volume_ctrl_function_t.DECREMENT:
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /*
         * received_xcmp_volume_ctrl_bcast is an example function for handling a volume control broadcast.
         * This function is intended to allow application specific handling of messages.
         */
        public static void received_xcmp_volume_ctrl_bcast(xcmp_msg_volume_ctrl_broadcast_msg_t vol_ctl_bcast)
        {
        }
        /*
         * received_xcmp_tone_control_reply is an example function for handling a tone control reply.
         * This function is intended to allow application specific handling of messages.
         */
        public static void received_xcmp_tone_control_reply(xcmp_msg_tone_control_reply_t tone_ctrl_rep)
        {
            try
            {
                if (tone_ctrl_rep.result == (byte)xcmp_reply_result_t.REPLY_SUCCESS)
                {
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /*
         * received_xcmp_tone_control_bcast is an example function for handling a tone control broadcast.
         * This function is intended to allow application specific handling of messages.
         */
        public static void received_xcmp_tone_control_bcast(xcmp_msg_tone_control_broadcast_t tone_ctrl_bcast)
        {
        }


        /*
        * received_xcmp_pui_bcast is an example function for handling a PUI broadcast.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_pui_bcast(xcmp_msg_pui_broadcast_t pui_brdcst_msg)
        {
            try
            {
                switch (pui_brdcst_msg.id)
                {

                    case (byte)xcmp_msg_pu_input.PUI_ID_ROTATORY_VOLUME:
                        if (pui_brdcst_msg.state == (byte)pui_volume_control_state_t.PUI_VOLUME_CONTROL_IDLE)
                        {
                        }
                        else
                        {
                        }
                        break;

                    case (byte)pui_id_t.PUI_SWITCHES_INPUTS_ID_2:
                        // The mic-down check needs the upper four bits of state to be clear.
                        if ((pui_brdcst_msg.type == (byte)pui_switch_input_2_type_t.PUI_SWITCH_INPUT_2_ID_TYPE)
                            && ((pui_brdcst_msg.state & 0xF0) == 0))
                        {
                            /* Mic down triggered */
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

        }

        /*
        * received_xcmp_mic_status_broadcast is an example function for handling a mic control broadcast.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_mic_status_broadcast(xcmp_msg_mic_control_broadcast_t mic_ctrl_bcast_msg)
        {
            try
            {
                byte rx_mic_ctrl_mic_type = 0;
                mic_type_t mic_type = new mic_type_t();
                radio_mic_control_msg_t mic_control = new radio_mic_control_msg_t();

                rx_mic_ctrl_mic_type = mic_ctrl_bcast_msg.mic_cntrl_mic_type;
                mic_type.mic_type_bitfield = xcmp_msg_mic_control.get_mic_type_bitfield(rx_mic_ctrl_mic_type);
                mic_type.multi_mic_selector = xcmp_msg_mic_control.get_mic_selector_bitfield(rx_mic_ctrl_mic_type);
                // The raw broadcast byte is cast to the enum without checking range. Values with
                // no name fall through to the default cases below.
                mic_control.radio_mic_state = (radio_mic_state_t)(mic_ctrl_bcast_msg.mic_cntrl_mic_state);

                switch (mic_type.mic_type_bitfield)
                {
                    case mic_type_bitfield_t.MIC_EXTERNAL:
                        mic_control.radio_mic_type = radio_mic_type_t.RADIO_MIC_CTRL_MIC_TYPE_EXTERNAL;
                        break;

                    case mic_type_bitfield_t.MIC_INTERNAL:
                    case mic_type_bitfield_t.MIC_OPTION_BOARD:
                    case mic_type_bitfield_t.MIC_TYPE_INVALID:
                    default:
                        mic_control.radio_mic_type = radio_mic_type_t.RADIO_MIC_CTRL_MIC_TYPE_INTERNAL;
                        break;
                }


                switch (mic_control.radio_mic_type)
                {
                    case radio_mic_type_t.RADIO_MIC_CTRL_MIC_TYPE_EXTERNAL:
                        switch (mic_control.radio_mic_state)
                        {
                            case radio_mic_state_t.RADIO_MIC_CTRL_MIC_STATE_NOISE_SUPPRESSED:
                                break;

                            case radio_mic_state_t.RADIO_MIC_CTRL_MIC_STATE_DISABLED:
                                break;

                            case radio_mic_state_t.RADIO_MIC_CTRL_MIC_STATE_ENABLED:
                                break;

                            case radio_mic_state_t.RADIO_MIC_CTRL_MIC_STATE_ENABLED_SEL:
                                break;

                            case radio_mic_state_t.RADIO_MIC_CTRL_MIC_STATE_UNSUPPORTED:
                            default:
                                break;
                        }
                        break;

                    case radio_mic_type_t.RADIO_MIC_CTRL_MIC_TYPE_INTERNAL:
                        break;
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        /*
        * received_xcmp_audio_filter_reply is an example function for handling an audio filter reply.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_audio_filter_reply(xcmp_msg_audio_filter_reply_t audio_filt_rep)
        {
            try
            {
                // Only accepted replies with the DINC type update the profile. Rejected replies
                // keep the earlier value.
                if (audio_filt_rep.result == (byte)xcmp_reply_result_t.REPLY_SUCCESS)
                {
                    /* Check to see if the type response reply is for requested DINC */
                    if (audio_filt_rep.type == xcmp_msg_audio_filter.AUDIO_FILTER_TYPE_DINC)
                    {
                        /* Note : Increment profile msg returned by XCMP_AUDIO_FILTER by 1
                        Profile B (5V/5V) - Return 1 in MAIN App, Send back 1 to XNL App
                        Profile C (5V/12V) - Return 2 in MAIN App, Send back 2 to XNL App
                        Profile D (12V/5V) - Return 3 in MAIN App, Send back 3 to XNL App
                        */
                        profile_msg = (byte)(audio_filt_rep.value + 1);
                    }
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /*
        * received_xcmp_audio_filter_bcast is an example function for handling an audio filter broadcast.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_audio_filter_bcast(xcmp_msg_audio_filter_broadcast_t audio_filt_bcast)
        {
            try
            {
                /* Check to see if the type of XCMP_AUDIO_FILTER broadcast is for DINC */
                if (audio_filt_bcast.type == xcmp_msg_audio_filter.AUDIO_FILTER_TYPE_DINC)
                {
                    /* Note : Increment profile msg returned by XCMP_AUDIO_FILTER by 1
                       Profile B (5V/5V) - Return 1 in MAIN App, Send back 1 to XNL App
                       Profile C (5V/12V) - Return 2 in MAIN App, Send back 2 to XNL App
                       Profile D (12V/5V) - Return 3 in MAIN App, Send back 3 to XNL App
                    */
                    profile_msg = (byte)(audio_filt_bcast.value + 1);
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /*
        * received_ver_info_req is an example function for handling a version info request.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_ver_info_req(xcmp_msg_ver_info_request_t ver_info_req)
        {
            try
            {
                // The buffer is newly allocated and sent without being filled, so the reply
                // carries ten zero bytes.
                byte[] fw_version_num = new byte[FRSM_SW_VERSION_BUFFER_SIZE];
                version_info_type_t ver_info = (version_info_type_t)ver_info_req.type;

                switch (ver_info)
                {
                    case version_info_type_t.FRSM_SW_VERSION:
                    case version_info_type_t.VERSION_INFO_TYPE_ACCY_SERIAL_NUMBER:
                    case version_info_type_t.VERSION_INFO_TYPE_OTHER_TYPE_LITE_SOFTWARE_VERSION:
                        xcmp_msg_ver_info.xcmp_msg_tx_version_info_reply((byte)xcmp_reply_result_t.REPLY_SUCCESS, fw_version_num, FRSM_SW_VERSION_BUFFER_SIZE);
                        break;

                    // Any other type gets an INVALID result with no data.
                    default:
                        xcmp_msg_ver_info.xcmp_msg_tx_version_info_reply(xcmp.INVALID_MSG_REPLY_RESULT_CODE, null, (byte)0);
                        break;
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /*
        * received_xcmp_ver_info_reply is an example function for handling a version info reply.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_ver_info_reply(xcmp_msg_ver_info_reply_t ver_info_rep, byte payload_size)
        {
            try
            {
                // A payload of at least 3 bytes means result, type and version text are all
                // present.
                if (payload_size >= FRSM_INVALID_VER_REQ_MES_SIZE)
                {
                    if (ver_info_rep.result == (byte)xcmp_reply_result_t.REPLY_SUCCESS)
                    {
                        // && binds tighter than ||, so this reads as value[1]=='0' OR
                        // (value[1]=='1' AND value[2]=='0').
                        if (ver_info_rep.value[1] == '0' || ver_info_rep.value[1] == '1' && ver_info_rep.value[2] == '0')
                        {
                        }
                    }
                }
                else if (payload_size == 1)
                {
                    if (ver_info_rep.result == (byte)xcmp_reply_result_t.REPLY_SUCCESS
                    && (ver_info_rep.value[0] == (byte)version_info_type_t.FRSM_SW_VERSION))
                    {
                        /* Request the firmware version. */
                        xcmp_msg_ver_info.xcmp_msg_tx_version_info_request((byte)version_info_type_t.FRSM_SW_VERSION);
                    }
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /*
        * received_xcmp_radio_status_reply is an example function for handling a radio status reply.
        * This function is intended to allow application specific handling of messages.
        */
        public static void received_xcmp_radio_status_reply(xcmp_msg_radio_status_reply_t radio_status_rep)
        {
        }

        /*
        * received_xcmp_unsupported_msg can be used by the application to be notified when it is receiving
        * unsupported XCMP opcodes.  This provides the application with a chance to add support for additional
        * XCMP opcodes.  Various host applications may rely on the XSM supporting these additional opcodes.
        */
        public static void received_xcmp_unsupported_msg(UInt16 opcode)
        {
            // Stores only the most recent unsupported opcode, for the application to check.
            unsupported_opcode = opcode;
        }

        /*
        * Similar to received_xcmp_unsupported_msg(), but this function handles the case
        * where the XCMP opcode that we are receiving is considered to be an invalid message.
        */
        public static void received_invalid_xcmp_msg(UInt16 opcode)
        {
            invalid_msg_opcode = opcode;
        }
    }
}
