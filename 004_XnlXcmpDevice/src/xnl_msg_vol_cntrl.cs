/*
 * Builds and parses XCMP volume-control messages. A request gets the accessory attenuator number
 * 0xffff and a function code chosen from the caller's enum, is serialised, and is sent as an XNL
 * data message. Replies and broadcasts are read field by field through xcmp_config's byte readers
 * and then handed to xcmp_config's received handlers. The payload length decides how many optional
 * trailing fields are read, and it counts the two opcode bytes.
 */
using System;
using System.Collections.Generic;
using accyUtils;

namespace XnlXcmpDevice
{
    public class xcmp_msg_volume_ctrl_broadcast_msg_t
    {
        public const byte message_size = 6;
        public UInt16 opcode { get; set; } // 0-1 Opcode
        public UInt16 attenuator_no { get; set; }   // 2-3 Attenuator Number
        public byte volume_data { get; set; }       // 4: Volume Level of accessory attenuator
        /// <summary>
        /// Byte 5, filled on receive only when the broadcast payload is at least 6 bytes.
        /// </summary>
        public byte audio_parameter { get; set; }


        /// <summary>
        /// Produces the same 6-byte layout that a full broadcast is parsed from: opcode,
        /// attenuator, volume, then audio parameter.
        /// </summary>
        public byte[] ToByteArray()
        {
            byte[] returnval = new byte[message_size];

            AccyUtils.writeUInt16(returnval, 0, opcode);
            AccyUtils.writeUInt16(returnval, (uint)2, attenuator_no);
            AccyUtils.writeByte(returnval, (uint)4, volume_data);
            AccyUtils.writeByte(returnval, (uint)5, audio_parameter);
            return (returnval);

        }
    }

    public class xcmp_msg_vol_cntrl
        {

        #region constants
        // Opcodes
        public const UInt16 XCMP_MSG_OPCODE_REQUEST_VOL_CNTRL = 0x0406;   
        /// <summary>
        /// The reply and broadcast opcodes are the request opcode 0x0406 with 0x8000 or 0xb000
        /// added in the high bits.
        /// </summary>
        public const UInt16 XCMP_MSG_OPCODE_REPLY_VOL_CNTRL = 0x8406;    
        public const UInt16 XCMP_MSG_OPCODE_BROADCAST_VOL_CNTRL = 0xb406;

        // functions
        public const byte XCMP_MSG_VOL_CTRL_FUNC_SET_VOLUME = 5;
        /// <summary>
        /// 128 is 0x80. The step-size reply 0x86 is likewise the step-size function 0x06 with 0x80
        /// set.
        /// </summary>
        public const byte XCMP_MSG_VOL_CTRL_FUNC_REPLY_VOLUME = 128;
        public const byte XCMP_MSG_VOL_CTRL_FUNC_NONE = 0;
        public const byte XCMP_MSG_VOL_CTRL_FUNC_STEP_SIZE = 0x06;
        public const byte XCMP_MSG_VOL_CTRL_FUNC_STEP_SIZE_REPLY = 0x86;

        // volume control steps
        public const UInt16 RADIO_VOLUME_CHANGE_MAX_STEPS = 256;
        public const byte ACCY_VOLUME_CHANGE_MAX_STEPS = 8;
        /// <summary>
        /// 8 accessory steps of 32 give 256, the same as RADIO_VOLUME_CHANGE_MAX_STEPS.
        /// </summary>
        public const UInt16 ACCY_VOLUME_STEP_SIZE = 32;
        public const UInt16 ACCY_VOLUME_ATTENUATOR_NUMBER = 0xffff;
        
        // msg size
        public const byte MIN_VOL_CNTRL_MSG_SIZE = 3;    
        /// <summary>
        /// The sizes count the 2-byte opcode. A reply is opcode plus result (3), then attenuator
        /// and function (6), then volume (7). A broadcast is opcode, attenuator and volume (5),
        /// then audio parameter (6).
        /// </summary>
        public const byte INCLUDE_VOLUME_DATA_SIZE = 7;
        public const byte MIN_VOL_CNTRL_REPLY_MSG_SIZE = 6;
        public const byte VOL_CNTRL_BCAST_MSG_SIZE = 6;
        public const byte LEGACY_VOL_CNTRL_BCAST_MSG_SIZE = 5;

        // Volume Levels
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_MIN = 0;
        /// <summary>
        /// Nine unevenly spaced points across the full byte range 0 to 255.
        /// </summary>
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_1 = 14;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_2 = 28;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_3 = 43;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_4 = 91;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_5 = 126;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_6 = 166;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_7 = 196;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_8 = 222;
        public const byte XCMP_MSG_VOL_CTRL_VOLUME_LEVEL_9 = 255;
        #endregion

    // Radio Side
        public success_failure_t xcmp_msg_tx_volume_control_request(xcmp_msg_volume_ctrl_function_t function, byte current_volume)
        {
            success_failure_t returnval = success_failure_t.FAILURE;
            try
            {
                xcmp_msg_volume_ctrl_request_msg_t xcmp_msg = new xcmp_msg_volume_ctrl_request_msg_t();
                byte xcmp_msg_size = xcmp_msg_volume_ctrl_request_msg_t.message_size;

                xcmp_msg.opcode = XCMP_MSG_OPCODE_REQUEST_VOL_CNTRL;
                xcmp_msg.attenuator_no = ACCY_VOLUME_ATTENUATOR_NUMBER;

                // Any other enum value leaves function at 0, which equals
                // XCMP_MSG_VOL_CTRL_FUNC_NONE, and leaves volume_data at 0.
                switch (function)
                {
                    case xcmp_msg_volume_ctrl_function_t.SPECIFIED_VALUE:
                        xcmp_msg.function = XCMP_MSG_VOL_CTRL_FUNC_SET_VOLUME;
                        xcmp_msg.volume_data = current_volume;
                        break;

                    case xcmp_msg_volume_ctrl_function_t.REPLY_CURR_VOL_SETTING:
                        xcmp_msg.function = XCMP_MSG_VOL_CTRL_FUNC_REPLY_VOLUME;
                        xcmp_msg.volume_data = current_volume;
                        break;
                }

                // returnval stays FAILURE if anything before this call throws.
                returnval = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_REQUEST, xcmp_msg.ToByteArray(), xcmp_msg_size);
            
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
            return returnval;
        }


        
        public static success_failure_t xcmp_msg_rx_volume_control_reply(UInt16 xcmp_payload)
        {
            // Only a payload shorter than 3 bytes turns this into FAILURE; an exception is logged
            // and the SUCCESS is kept.
            success_failure_t returnval = success_failure_t.SUCCESS;
            try
            {

                if (xcmp_payload >= MIN_VOL_CNTRL_MSG_SIZE)
                {
                    xcmp_msg_volume_ctrl_reply_msg_t xcmp_msg = new xcmp_msg_volume_ctrl_reply_msg_t();

                    xcmp_msg.result = xcmp_config.xcmp_get_1byte();

                    // Fields are read strictly in wire order. For example, a payload of 6 reads
                    // result, attenuator and function but not volume_data, which stays 0.
                    if (xcmp_payload >= MIN_VOL_CNTRL_REPLY_MSG_SIZE)
                    {
                        xcmp_msg.attenuator_no = xcmp_config.xcmp_get_2bytes();
                        xcmp_msg.function = xcmp_config.xcmp_get_1byte();

                        if (xcmp_payload >= INCLUDE_VOLUME_DATA_SIZE)
                        {
                            xcmp_msg.volume_data = xcmp_config.xcmp_get_1byte();
                        }
                    }

                    // The payload length is passed along so the handler can tell which fields were
                    // actually filled in.
                    xcmp_config.received_xcmp_volume_ctrl_reply(xcmp_msg, xcmp_payload);
                }
                else
                {
                    returnval = success_failure_t.FAILURE;
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
            return returnval;
        }

        #region AMBE BCAST
        public static success_failure_t xcmp_msg_rx_volume_control_broadcast(UInt16 xcmp_payload)
        {
            success_failure_t returnval = success_failure_t.SUCCESS;
            try
            {

                // A 5-byte legacy broadcast has no audio_parameter, so that field is left at 0.
                if (xcmp_payload >= LEGACY_VOL_CNTRL_BCAST_MSG_SIZE)
                {
                    xcmp_msg_volume_ctrl_broadcast_msg_t xcmp_msg_broadcast = new xcmp_msg_volume_ctrl_broadcast_msg_t();

                    xcmp_msg_broadcast.attenuator_no = xcmp_config.xcmp_get_2bytes();
                    xcmp_msg_broadcast.volume_data = xcmp_config.xcmp_get_1byte();

                    if (xcmp_payload >= VOL_CNTRL_BCAST_MSG_SIZE)
                    {
                        xcmp_msg_broadcast.audio_parameter = xcmp_config.xcmp_get_1byte();
                    }

                    xcmp_config.received_xcmp_volume_ctrl_bcast(xcmp_msg_broadcast);
                }
                else
                {
                    returnval = success_failure_t.FAILURE;
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

            return returnval;
        }

        #endregion

    }
}
