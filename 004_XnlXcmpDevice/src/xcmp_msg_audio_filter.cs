/*
 * Parses and builds the audio filter messages of XCMP. The reply and broadcast parsers run after
 * xcmp.xcmp_process_message has taken the 2-byte opcode from the shared payload queue, which it
 * does only in the XCMP_IDLE state. They then pull the remaining fields one byte at a time through
 * xcmp_config.xcmp_get_1byte and pass a filled message object to the xcmp_config handler. Outgoing
 * requests are packed by ToByteArray and handed to xnl_msg_data_msg.xnl_tx_data_msg. The
 * payload_length given to each parser counts the opcode bytes too.
 */
using System;
using static XnlXcmpDevice.cSource.Xnl_machine.device_implementations.xnl_device.device;
using accyUtils;

namespace XnlXcmpDevice
{
    /* Message structure for XCMP request message */
    public class xcmp_msg_audio_filter_request_t
    {
        public const byte message_size = 4;
        public UInt16 opcode { get; set; }
        public byte function { get; set; }
        public byte type { get; set; }

        public byte[] ToByteArray()
        {
            // The layout is opcode at offsets 0-1, function at 2 and type at 3, for 4 bytes in
            // all, matching message_size.
            byte[] bytes = new byte[message_size];
            AccyUtils.writeUInt16(bytes, 0, this.opcode);
            AccyUtils.writeByte(bytes, 2, this.function);
            AccyUtils.writeByte(bytes, 3, this.type);
            return bytes;
        }

    };

    /* Message structure for XCMP reply message */
    public class xcmp_msg_audio_filter_reply_t
    {
        public const byte message_size = 6;
        public UInt16 opcode { get; set; }
        public byte result { get; set; }
        public byte function { get; set; }
        public byte type { get; set; }
        public byte value { get; set; }

        public byte[] ToByteArray()
        {
            // The layout is opcode at 0-1, then result, function, type and value at 2 to 5, for 6
            // bytes in all.
            byte[] bytes = new byte[message_size];
            AccyUtils.writeUInt16(bytes, 0, this.opcode);
            AccyUtils.writeByte(bytes, 2, this.result);
            AccyUtils.writeByte(bytes, 3, this.function);
            AccyUtils.writeByte(bytes, 4, this.type);
            AccyUtils.writeByte(bytes, 5, this.value);
            return bytes;
        }
    };

    /* Message structure for XCMP Broadcast message */
    public class xcmp_msg_audio_filter_broadcast_t
    {
        public const byte message_size = 4;
        public UInt16 opcode { get; set; }
        public byte type { get; set; }
        public byte value { get; set; }

        public byte[] ToByteArray()
        {
            // The layout is opcode at 0-1, type at 2 and value at 3, for 4 bytes in all.
            byte[] bytes = new byte[message_size];
            AccyUtils.writeUInt16(bytes, 0, this.opcode);
            AccyUtils.writeByte(bytes, 2, this.type);
            AccyUtils.writeByte(bytes, 3, this.value);
            return bytes;
        }
    };

    public class xcmp_msg_audio_filter
    {
        
        public const UInt16 XCMP_MSG_OPCODE_REQUEST_AUDIO_FILTER = 1105;
        /// <summary>
        /// The reply opcode is the request opcode with bit 0x8000 set (0x0451 | 0x8000 = 0x8451 =
        /// 33873). The broadcast opcode is 0xB451 = 46161. A broadcast has a non-zero top nibble
        /// under XCMP_MSG_REQUEST_OPCODE_MASK, so it is never treated as an unsupported request.
        /// </summary>
        public const UInt16 XCMP_MSG_OPCODE_REPLY_AUDIO_FILTER = 33873;
        public const UInt16 XCMP_MSG_OPCODE_BROADCAST_AUDIO_FILTER = 46161;
        public const byte AUDIO_FILTER_BROADCAST_MSG_SIZE = 4;
        public const byte AUDIO_FILTER_REPLY_MSG_SIZE = 6;
        /// <summary>
        /// Three bytes is a 2-byte opcode plus a lone result code. An unsupported or invalid reply
        /// carries no function, type or value.
        /// </summary>
        public const byte AUDIO_FILTER_UNSUPPORTED_REPLY_SIZE = 3;
        public const byte AUDIO_FILTER_FUNC_GET = 0x80;
        public const byte AUDIO_FILTER_TYPE_DINC = 0x00;



        /*
        *   xcmp_msg_rx_audio_filter_reply is used to parse a incoming XCMP_AUDIO_FILTER reply and then set the proper values
        *   in the XCMP_MSG_AUDIO_FILTER_REPLY XNL msg structure
        */
        public static success_failure_t xcmp_msg_rx_audio_filter_reply(UInt16 xcmp_payload)
        {
            var rx_status = success_failure_t.SUCCESS;

            try
            {
                xcmp_msg_audio_filter_reply_t xcmp_msg_audio_filter_reply = new xcmp_msg_audio_filter_reply_t();
                // The minimum of 6 is the 2 opcode bytes already consumed plus the four fields
                // read below. The fields must be dequeued in wire order, because each call removes
                // the next byte of the queue.
                if (xcmp_payload >= xcmp_msg_audio_filter.AUDIO_FILTER_REPLY_MSG_SIZE)
                {
                    /* grab the message parameters */
                    xcmp_msg_audio_filter_reply.result = xcmp_config.xcmp_get_1byte();			/* Pop result code. */
                    xcmp_msg_audio_filter_reply.function = xcmp_config.xcmp_get_1byte();			/* Pop reply function. */
                    xcmp_msg_audio_filter_reply.type = xcmp_config.xcmp_get_1byte();				/* Pop requested audio filter type. */
                    xcmp_msg_audio_filter_reply.value = xcmp_config.xcmp_get_1byte();				/* Pop requested filter state. */
                }
                else
                {
                    /* In the case of unsupported and invalid messages there is not a value to return */
                    if (xcmp_payload == xcmp_msg_audio_filter.AUDIO_FILTER_UNSUPPORTED_REPLY_SIZE)
                        xcmp_msg_audio_filter_reply.result = xcmp_config.xcmp_get_1byte();
                    else
                        rx_status = success_failure_t.FAILURE;
                }

                // The handler is called on every path that throws no exception, including FAILURE.
                // Any field that was not read keeps its default of 0.
                xcmp_config.received_xcmp_audio_filter_reply(xcmp_msg_audio_filter_reply);
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

            // If an exception is caught and logged, the status set before it is returned.
            return rx_status;
        }

        /*
        *   xcmp_msg_rx_audio_filter_broadcast is used to parse a incoming XCMP_AUDIO_FILTER broadcast and then set the proper values
        *   in the XCMP_MSG_AUDIO_FILTER_BROADCAST XNL msg structure
        */
        public static success_failure_t xcmp_msg_rx_audio_filter_broadcast(UInt16 xcmp_payload)
        {
            var rx_status = success_failure_t.SUCCESS;

            try
            {
                xcmp_msg_audio_filter_broadcast_t xcmp_msg_audio_filter_bcast = new xcmp_msg_audio_filter_broadcast_t();

                // Four bytes is the opcode plus type and value. A shorter broadcast is rejected,
                // and the handler is not called.
                if (xcmp_payload >= xcmp_msg_audio_filter.AUDIO_FILTER_BROADCAST_MSG_SIZE)
                {
                    /* grab the message parameters */
                    xcmp_msg_audio_filter_bcast.type = xcmp_config.xcmp_get_1byte();			/* Pop incoming audio filter type. */
                    xcmp_msg_audio_filter_bcast.value = xcmp_config.xcmp_get_1byte();			/* Pop reported audio filter state. */

                    // The handler compares type with AUDIO_FILTER_TYPE_DINC and stores value + 1
                    // as the profile byte.
                    xcmp_config.received_xcmp_audio_filter_bcast(xcmp_msg_audio_filter_bcast);
                }
                else
                {
                    rx_status = success_failure_t.FAILURE;
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
            return rx_status;
        }

        /*
        *   xcmp_msg_tx_audio_filter_request is used to Tx a XCMP_AUDIO_FILTER request message
        */
        private success_failure_t xcmp_msg_tx_audio_filter_request(UInt16 xnl_devid, byte function, byte filter_type)
        {
            success_failure_t call_status = success_failure_t.FAILURE;

            try
            {
                xcmp_msg_audio_filter_request_t xcmp_msg_audio_filter_request = new xcmp_msg_audio_filter_request_t();
                // The payload size is the fixed 4 bytes of the request, so it equals the length of
                // the array from ToByteArray.
                byte msg_payload_size = xcmp_msg_audio_filter_request_t.message_size;

                /* Fill the structure with the proper information */
                xcmp_msg_audio_filter_request.opcode = XCMP_MSG_OPCODE_REQUEST_AUDIO_FILTER;
                xcmp_msg_audio_filter_request.function = function;
                xcmp_msg_audio_filter_request.type = filter_type;


                /* Send the XCMP message */
                call_status = xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_REQUEST, xcmp_msg_audio_filter_request.ToByteArray(), msg_payload_size);
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }

            return call_status;
        }
    }
}
