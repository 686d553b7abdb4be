/*
 * Frames raw bytes from the radio link into XNL messages, runs the XNL connection handshake, and
 * passes XCMP payloads to xcmp. xnl_xcmp_data_parser queues incoming bytes, and
 * xnl_received_complete_message splits them into complete messages, copying each into
 * xnl_receive_array_glb. xnl_state_machine then decodes each message against the opcode the
 * current state expects, sending auth key and connection requests until authentication completes
 * and then handling data messages and acknowledgements. All state lives in the static device
 * struct and static queues, and xnl_init_component must run before any data is parsed. Timer
 * callbacks reset the framer, retry unacknowledged sends or restart the handshake.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Reflection;
using vallatecUtils;

namespace XnlXcmpDevice
{
    /// <summary>
    /// Every field and most methods are static, so several instances still drive one shared device;
    /// an instance mainly gives access to the non-static parser and state-machine entry points.
    /// </summary>
    public class xnl_device
    {
        #region Public Members
        // Global Variables
        public const byte XNL_HEADER_SIZE = 12;
        public const ushort MESSAGE_COUNTER_LIMIT = 7; // 3 Bits
        public const byte XNL_AUTH_LVL_INT = 0;
        public const byte XNL_PROTOCOL_VERSION_NUMBER = 1; // as of now only Protocol 1 is supported.
        public const ushort XNL_ADDRESS_NOT_ASSIGNED = 0;
        /// <summary>
        /// Written to rx_flag when a master status broadcast arrives, so the next data request
        /// counts as new unless its flags byte is also 255.
        /// </summary>
        public const byte XNL_RX_FLAG_RESET = 255;
        public const byte XNL_FLAGS_UNUSED = 0;
        /// <summary>
        /// Only a connection reply whose flags byte equals exactly this value turns
        /// acknowledgements off; any other value turns them on.
        /// </summary>
        public const byte XNL_FLAGS_ACK_NOT_REQUIRED = 8;
        public const ushort XNL_TRANS_ID_NOT_REQUIRED = 0;
        public const ushort XNL_NO_PAYLOAD = 0;
        public const byte XNL_PROTO_XNL_CTRL = 0;
        public const byte XNL_PROTO_XCMP = 1;
        public const byte XCMP_MSG_TYPE_MASK = 0xF0;
        public const byte XNL_CONN_SUCCESS = 1;
        public const byte XNL_CONN_FAILURE = 0;
        public const ushort XNL_BROADCAST_ADDRESS = 0;
        public const byte XNL_MAX_FLAG_COUNT = (byte)MESSAGE_COUNTER_LIMIT; // Max 7; 8th msg has same flags as 1st
        // XNL Op-Codes
        public const ushort XNL_MASTER_STATUS_BRDCAST_OPCODE_0002 = 0x0002;
        public const ushort XNL_DEVICE_MASTER_QUERY_OPCODE_0003 = 0x0003;
        public const ushort XNL_DEVICE_AUTH_KEY_REQUEST_OPCODE_0004 = 0x0004;
        public const ushort XNL_DEVICE_AUTH_KEY_REPLY_OPCODE_0005 = 0x0005;
        public const ushort XNL_DEVICE_CONN_REQUEST_OPCODE_0006 = 0x0006;
        public const ushort XNL_DEVICE_CONN_REPLY_OPCODE_0007 = 0x0007;
        public const ushort XNL_DEVICE_SYSMAP_BRDCAST_OPCODE_0009 = 0x0009;
        public const ushort XNL_DATA_MSG_OPCODE_000B = 0x000B;
        public const ushort XNL_DATA_MSG_ACK_OPCODE_000C = 0x000C;
        /// <summary>
        /// Only used as a logging threshold after a parse pass. The number of messages actually
        /// recorded per pass is bounded by the length of device.received_message_size.
        /// </summary>
        public const byte MAX_EXPECTED_NUMBER_OF_MESSAGES = 5;
        public const byte XNL_DATA_MSG_BRDCST = 0;
        public const byte XNL_DATA_MSG_REQUEST = 1;
        public const byte XNL_DATA_MSG_REPLY = 2;
        public const byte XNL_UNSUPPORTED_REQ = 3;
        /// <summary>
        /// Auth key reply payload: a 2-byte temporary device address followed by four 2-byte words,
        /// all read in the auth key reply branch of xnl_decode_message.
        /// </summary>
        public const ushort XNL_DEVICE_AUTH_KEY_REPLY_PAYLOAD = 10;
        /// <summary>
        /// The connection reply decoder reads only the first 4 of these 14 bytes; the trailing
        /// bytes are discarded at the end of xnl_decode_message.
        /// </summary>
        public const ushort XNL_DEVICE_CONN_REPLY_PAYLOAD = 14;
        public const ushort XNL_DEVICE_CONN_REQUEST_PAYLOAD = 12;
        /// <summary>
        /// Bytes between the opcode and the payload size field: type 1, flags 1, destination 2,
        /// source 2 and transaction id 2. The framer counts them in WAITING_FOR_XNL_ADDRESSES.
        /// </summary>
        public const byte XNL_BODY_BYTE_TOTAL = 8;


        /// <summary>
        /// Holds two 32-bit values built from the four words of the auth key reply. It is zeroed by
        /// xnl_init_component, xnl_init and xnl_reset.
        /// </summary>
        public static uint[] unencrypted_auth_value_array_glb = new uint[2] { 0, 0 };
        /// <summary>
        /// Read by xnl_init. When true, every full initialisation arms the master status query
        /// timer.
        /// </summary>
        public static bool sendMasterQueryBroadcast = false;
        /// <summary>
        /// xnl_buffer_transfer_to_receive appends each complete framed message here. The
        /// data-message branch of xnl_decode_message copies payload bytes from its front.
        /// </summary>
        public static Queue<byte> xnl_receive_array_glb = new Queue<byte>(); // Gets reinitialized with the start of every message
        public static Queue<byte> xnl_transmit_array_glb = new Queue<byte>();
        /// <summary>
        /// xnl_init points device.retry_buffer_ptr at this queue, so the device struct and any code
        /// using the static field share one object.
        /// </summary>
        public static Queue<byte> xnl_retry_array_glb = new Queue<byte>();
        /// <summary>
        /// Address offered in the auth key reply. A connection reply is accepted only if its
        /// destination equals this value, and it is reset to XNL_ADDRESS_NOT_ASSIGNED on init and
        /// reset.
        /// </summary>
        public static ushort temp_xnl_dev_address;
        /// <summary>
        /// Single shared protocol state. It is null until xnl_init_component creates it, so parsing
        /// or timer callbacks before that call would only reach the catch blocks.
        /// </summary>
        public static xnl_device_struct_t device;

        /// <summary>
        /// Only stores the static flag; nothing is initialised until xnl_init_component is called.
        /// </summary>
        public xnl_device(bool sendMQB)
        {
            sendMasterQueryBroadcast = sendMQB;
        }

        /// <summary>
        /// Must be called once before feeding data. It creates a fresh device struct, clears the
        /// auth values, initialises xnl_config's buffers and then runs xnl_init.
        /// </summary>
        public void xnl_init_component()
        {
            try
            {
                // Created before xnl_init because xnl_init writes into device's fields rather than
                // creating it.
                device = new xnl_device_struct_t();
                unencrypted_auth_value_array_glb[0] = 0;
                unencrypted_auth_value_array_glb[1] = 0;
                xnl_config.xnl_buffer_init();
                xnl_init();
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion

        #region Private Methods
        // Common Methods
        private static void xnl_init()
        {
            // Puts every field of device back to its starting value, including the byte framer, so
            // any partial message is lost. Both the handshake state and the XCMP state go back to
            // their first waiting states.
            try
            {
                device.hw_state = device_state_t.WAITING_FOR_XNL_OPCODE_HI;
                device.state = xnl_states_t.WAITING_FOR_MASTER_STATUS_BRDCST_MSG;
                device.xcmp_state = xcmp_states_t.WAITING_FOR_XCMP_DEVINIT;
                device.address = 0;
                device.tx_transaction_id_base = 0;
                device.transaction_id_counter = 0;
                device.rx_transaction_id = 0;
                device.rx_flag = 0x00;
                device.tx_flag = 0x00;
                device.src_address = 0x00;
                device.retry_message_size = 0;
                device.retry_counter = 0;
                device.is_ack_feature_enabled = false;
                device.is_xnl_authentication_complete = false;
                device.is_xcmp_authentication_complete = false;
                device.is_ack_pending = false;
                device.payload_counter = 0;
                device.payload_size = 0;
                device.hw_message_size = 0;
                device.hw_payload_counter = 0;
                device.hw_payload_size = 0;
                device.hw_more_msg_remaining = false;
                // New collection instances replace the old ones, so any bytes still queued for
                // framing or awaiting retry hand-off are dropped along with their lock objects.
                device.hw_rx_buffer = new Queue<byte>();
                device.hw_tx_buffer = new List<Queue<byte>>();
                device.hw_complete_msg = new Queue<byte>();
                device.hw_error_msgs = new List<string>();
                device.received_messages = new Queue<Queue<byte>>();
                device.retry_buffer_ptr = xnl_retry_array_glb;
                device.sysmap_info = new List<sysmap_t>();
                device.device_status_info = new List<device_status_info_t>();
                unencrypted_auth_value_array_glb[0] = 0;
                unencrypted_auth_value_array_glb[1] = 0;
                temp_xnl_dev_address = XNL_ADDRESS_NOT_ASSIGNED;
                // With the option on, the query timer starts the master query cycle;
                // send_xnl_master_query_msg re-arms the same timer each time it sends.
                if (sendMasterQueryBroadcast)
                {
                    xnl_config.xnl_schedule_timer(xnl_config.XNL_DEVICE_MASTER_STATUS_QUERY_TIMER, xnl_config.XNL_DEVICE_MASTER_STATUS_QUERY_TIMER_VALUE);
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Lighter than xnl_init: it drops authentication and addressing back to the handshake
        /// start but leaves hw_state, the framing buffers, rx_flag, src_address and sysmap data
        /// alone. Framing of the byte stream therefore continues uninterrupted.
        /// </summary>
        private void xnl_reset()
        {
            try
            {
                device.state = xnl_states_t.WAITING_FOR_MASTER_STATUS_BRDCST_MSG;
                device.xcmp_state = xcmp_states_t.WAITING_FOR_XCMP_DEVINIT;
                device.address = 0;
                device.tx_transaction_id_base = 0;
                device.transaction_id_counter = 0;
                device.rx_transaction_id = 0;
                device.tx_flag = 0x00;
                device.retry_message_size = 0;
                device.retry_counter = 0;
                device.is_ack_feature_enabled = false;
                device.is_ack_pending = false;
                device.is_xnl_authentication_complete = false;
                device.is_xcmp_authentication_complete = false;
                unencrypted_auth_value_array_glb[0] = 0;
                unencrypted_auth_value_array_glb[1] = 0;
                temp_xnl_dev_address = XNL_ADDRESS_NOT_ASSIGNED;
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Accepts only opcodes this device can receive; outgoing request opcodes such as 0x0003,
        /// 0x0004 and 0x0006 are rejected. The framer calls it with the single low opcode byte,
        /// since the high byte has already been checked as 0x00.
        /// </summary>
        private success_failure_t xnl_is_valid_opcode(UInt16 opcode)
        {
            try
            {
                switch (opcode)
                {
                    case XNL_MASTER_STATUS_BRDCAST_OPCODE_0002:
                    case XNL_DEVICE_AUTH_KEY_REPLY_OPCODE_0005:
                    case XNL_DEVICE_CONN_REPLY_OPCODE_0007:
                    case XNL_DEVICE_SYSMAP_BRDCAST_OPCODE_0009:
                    case XNL_DATA_MSG_OPCODE_000B:
                    case XNL_DATA_MSG_ACK_OPCODE_000C:
                        return success_failure_t.SUCCESS;
                    default:
                        return success_failure_t.FAILURE;
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                return success_failure_t.FAILURE;
            }
        }
        #endregion

        #region Public Methods
        // XNL XCMP data Parser Public method
        public void xnl_xcmp_data_parser(Byte[] data_ptr, UInt16 data_length)
        {
            // Appends the chunk to hw_rx_buffer, then frames exactly data_length bytes from it.
            // Framer state persists in device between calls, so a message split across two chunks
            // completes on the second call, and a chunk holding several messages yields several
            // sizes.
            try
            {
                // Copying the incomming data to hw_rx_buffer queue.
                for (ushort loop_var = 0; loop_var < data_length; loop_var++)
                {
                    lock (device.hw_rx_buffer)
                    {
                        device.hw_rx_buffer.Enqueue(data_ptr[loop_var]);
                    }
                }

                // The xnl_received_complete_message function call handles scenario when multiple messages in single shot and segmented message.
                if (xnl_received_complete_message(data_length) == success_failure_t.SUCCESS)
                {
                    // Each recorded size is passed to the state machine in arrival order.
                    // xnl_decode_message uses it to discard any bytes it did not read, keeping the
                    // next message aligned.
                    for (ushort loop_var = 0; loop_var < device.received_message_count; loop_var++)
                    {
                        xnl_state_machine(device.received_message_size[loop_var]);
                    }
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Byte-at-a-time framer. Each byte moves from hw_rx_buffer to hw_complete_msg and advances
        /// hw_state through opcode, 8 header bytes, 2-byte payload size and payload. For example,
        /// an auth key reply with payload 10 ends with hw_message_size 12 + 10 = 22. Each completed
        /// message is transferred out and its size recorded. SUCCESS means at least one message
        /// completed during this pass.
        /// </summary>
        private success_failure_t xnl_received_complete_message(ushort p_size)
        {
            ushort message_loop;
            byte complete_message;
            byte messageIndex = 0;
            success_failure_t return_value = success_failure_t.FAILURE;

            try
            {
                for (message_loop = 0; message_loop < p_size; message_loop++)
                {
                    lock (device.hw_rx_buffer)
                    {
                        complete_message = device.hw_rx_buffer.Dequeue();
                    }
                    lock (device.hw_complete_msg)
                    {
                        device.hw_complete_msg.Enqueue(complete_message);
                    }

                    switch (device.hw_state)
                    {
                        case device_state_t.WAITING_FOR_XNL_OPCODE_HI:
                            // Every XNL opcode in use has a zero high byte, so any other byte here
                            // is treated as noise, dropped and cleared from the partial message.
                            if (complete_message == 0x00) // XNL OpCode Byte 1 is 0 for each message.
                            {
                                device.hw_state = device_state_t.WAITING_FOR_XNL_OPCODE_LO;
                                // Counting restarts at 1 for the opcode high byte just accepted.
                                device.hw_message_size = 1;

                                // Schedule a timer to clear next message seq, if data is corrupted.
                                xnl_config.xnl_schedule_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER, xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER_VALUE);
                            }
                            else
                            {
                                lock (device.hw_complete_msg)
                                {
                                    device.hw_complete_msg.Clear();
                                }
                            }
                            break;
                        case device_state_t.WAITING_FOR_XNL_OPCODE_LO:
                            // A bad low byte discards the pair and returns to hunting for a 0x00,
                            // cancelling the parse timer that the high byte started.
                            if (xnl_is_valid_opcode(complete_message) == success_failure_t.SUCCESS)
                            {
                                device.hw_state = device_state_t.WAITING_FOR_XNL_ADDRESSES;
                                device.hw_message_size++;
                            }
                            else // Invalid Opcode detected
                            {
                                xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);
                                device.hw_state = device_state_t.WAITING_FOR_XNL_OPCODE_HI;
                                device.hw_message_size = 0;
                                lock (device.hw_complete_msg)
                                {
                                    device.hw_complete_msg.Clear();
                                }
                            }
                            break;
                        case device_state_t.WAITING_FOR_XNL_ADDRESSES:
                            // payload_counter is reused here to count the 8 header body bytes; it
                            // is reset to 0 before payload_size takes it over.
                            device.payload_counter++;
                            device.hw_message_size++;
                            if (device.payload_counter == XNL_BODY_BYTE_TOTAL)
                            {
                                device.payload_counter = 0;
                                device.hw_state = device_state_t.WAITING_FOR_XNL_PAYLOAD_SIZE_HI;
                            }
                            break;
                        case device_state_t.WAITING_FOR_XNL_PAYLOAD_SIZE_HI:
                            // Payload size is big-endian: a high byte of 0x00 and a low byte of
                            // 0x0E give 14.
                            device.payload_size = complete_message;
                            device.payload_size <<= 8;
                            device.hw_message_size++;
                            device.hw_state = device_state_t.WAITING_FOR_XNL_PAYLOAD_SIZE_LO;
                            break;
                        case device_state_t.WAITING_FOR_XNL_PAYLOAD_SIZE_LO:
                            device.payload_size |= complete_message;
                            device.payload_counter = device.payload_size;
                            device.hw_message_size++;
                            // A zero-length message, such as a data acknowledgement, is complete
                            // as soon as the size bytes arrive.
                            if (device.payload_counter == XNL_NO_PAYLOAD)
                            {
                                device.hw_state = device_state_t.WAITING_FOR_XNL_OPCODE_HI;
                                // Sizes past the end of received_message_size are not recorded;
                                // that message's bytes are cleared and not passed on.
                                if (messageIndex < device.received_message_size.Length)
                                {
                                    device.received_message_size[messageIndex] = device.hw_message_size;
                                    messageIndex++;
                                    xnl_buffer_transfer_to_receive();
                                    return_value = success_failure_t.SUCCESS;
                                }
                                else
                                {
                                    writeLog(MethodBase.GetCurrentMethod().Name + ": Max number of expected messages received");
                                    lock (device.hw_complete_msg)
                                    {
                                        device.hw_complete_msg.Clear();
                                    }
                                }
                            }
                            else if (device.payload_size < (255 - XNL_HEADER_SIZE))
                            {
                                device.hw_state = device_state_t.WAITING_FOR_XNL_COMPLETE_PAYLOAD;
                            }
                            else
                            {
                                writeLog(MethodBase.GetCurrentMethod().Name + ": Error happened while copying data");
                            }
                            break;
                        case device_state_t.WAITING_FOR_XNL_COMPLETE_PAYLOAD:
                            // Counts the payload down from payload_size; the message completes
                            // when it reaches zero.
                            device.payload_counter--;
                            device.hw_message_size++;
                            if (device.payload_counter == XNL_NO_PAYLOAD)
                            {
                                device.hw_state = device_state_t.WAITING_FOR_XNL_OPCODE_HI;
                                if (messageIndex < device.received_message_size.Length)
                                {
                                    device.received_message_size[messageIndex] = device.hw_message_size;
                                    messageIndex++;
                                    xnl_buffer_transfer_to_receive();
                                    return_value = success_failure_t.SUCCESS;
                                }
                                else
                                {
                                    writeLog(MethodBase.GetCurrentMethod().Name + ": Max number of expected messages received");
                                    lock (device.hw_complete_msg)
                                    {
                                        device.hw_complete_msg.Clear();
                                    }
                                }
                            }
                            break;
                    }
                }
                // Tells xnl_xcmp_data_parser how many entries of received_message_size belong to
                // this pass; entries from earlier passes beyond this count are ignored.
                device.received_message_count = messageIndex;
                if (messageIndex > MAX_EXPECTED_NUMBER_OF_MESSAGES)
                {
                    writeLog(MethodBase.GetCurrentMethod().Name + ": Max number of expected messages received");
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
            return return_value;
        }

        /// <summary>
        /// Moves one completed message out of hw_complete_msg. A copy is queued in
        /// received_messages, and hw_message_size bytes are appended to xnl_receive_array_glb,
        /// where xnl_decode_message reads them.
        /// </summary>
        private void xnl_buffer_transfer_to_receive()
        {
            try
            {
                byte temp_byte;
                // The copy is taken before the dequeue loop empties hw_complete_msg.
                device.received_messages.Enqueue(new Queue<Byte>(device.hw_complete_msg));
                for (int i = 0; i < device.hw_message_size; i++)
                {
                    lock (device.hw_complete_msg)
                    {
                        temp_byte = device.hw_complete_msg.Dequeue();
                    }
                    lock (xnl_receive_array_glb)
                    {
                        xnl_receive_array_glb.Enqueue(temp_byte);
                    }
                }
                lock (device.hw_complete_msg)
                {
                    device.hw_complete_msg.Clear();
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion

        // XNL Device and State Machine
        #region Public Methods
        public void xnl_state_machine(ushort bytes_to_check)
        {
            // Dispatch depends on is_xnl_authentication_complete, which only the connection reply
            // sets and xnl_reset clears. Messages before and after authentication are therefore
            // decoded by different handlers.
            try
            {
                if (device.is_xnl_authentication_complete)
                {
                    xnl_state_machine_idle(bytes_to_check);
                }
                else
                {
                    xnl_state_machine_init(bytes_to_check);
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Handshake steps: master status broadcast, then send an auth key request; auth key reply,
        /// then send a connection request; connection reply, then either open XCMP messaging or
        /// restart from the auth key request. Messages that do not match the current step leave the
        /// state unchanged.
        /// </summary>
        private void xnl_state_machine_init(ushort bytes_to_check)
        {
            try
            {
                switch (device.state)
                {
                    case xnl_states_t.WAITING_FOR_MASTER_STATUS_BRDCST_MSG:
                        // Only this step tells failure apart from other results. An explicit
                        // XNL_FAILURE restarts everything, while XNL_UNUSUAL_REQ (an unexpected
                        // data message or sysmap broadcast) is ignored.
                        xnl_return_value_t ret_value = xnl_decode_message(XNL_MASTER_STATUS_BRDCAST_OPCODE_0002, bytes_to_check);
                        if (ret_value == xnl_return_value_t.XNL_SUCCESS)
                        {
                            xnl_config.xnl_cancel_timer(xnl_config.XNL_DEVICE_MASTER_STATUS_QUERY_TIMER);
                            xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);

                            // Schedule device enumeration
                            xnl_config.xnl_schedule_timer(xnl_config.XNL_ENUM_COMPLETE_TIMER, xnl_config.XNL_ENUM_COMPLETE_TIMER_VALUE);

                            xnl_msg_device_auth_key.xnl_tx_device_auth_key_request_msg();
                            device.state = xnl_states_t.WAITING_FOR_DEVICE_KEY_REPLY_MSG;
                        }
                        else if (ret_value == xnl_return_value_t.XNL_FAILURE)
                        {
                            radio_xnl_xcmp_manager_init();
                        }
                        else
                        {
                            // no match, do nothing
                        }
                        break;
                    case xnl_states_t.WAITING_FOR_DEVICE_KEY_REPLY_MSG:
                        if (xnl_decode_message(XNL_DEVICE_AUTH_KEY_REPLY_OPCODE_0005, bytes_to_check) == xnl_return_value_t.XNL_SUCCESS)
                        {
                            xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);
                            xnl_msg_device_conn.xnl_tx_device_conn_request_msg();
                            device.state = xnl_states_t.WAITING_FOR_DEVICE_CONN_REPLY_MSG;
                        }
                        break;
                    case xnl_states_t.WAITING_FOR_DEVICE_CONN_REPLY_MSG:
                        if (xnl_decode_message(XNL_DEVICE_CONN_REPLY_OPCODE_0007, bytes_to_check) == xnl_return_value_t.XNL_SUCCESS)
                        {
                            xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);
                            // The flag was set moments earlier by xnl_decode_message from the
                            // reply's connection status byte, so this branch reflects the reply
                            // that was just decoded.
                            if (device.is_xnl_authentication_complete)
                            {
                                device.state = xnl_states_t.XCMP_OVER_XNL_MESSAGING;
                                xnl_config.xnl_init_complete(); // This will allow app layer to send XCMP messages
                            }
                            else
                            {
                                // authentication failed. 
                                xnl_reauthentication();
                            }
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// After authentication, only data messages and their acknowledgements are expected; the
        /// opcode passed in depends on whether this device is waiting for an ACK.
        /// </summary>
        private void xnl_state_machine_idle(ushort bytes_to_check)
        {
            try
            {
                if (device.state == xnl_states_t.XCMP_OVER_XNL_MESSAGING)
                {
                    xnl_return_value_t ret_value;
                    if (device.is_ack_feature_enabled && device.is_ack_pending)
                    {
                        ret_value = xnl_decode_message(XNL_DATA_MSG_ACK_OPCODE_000C, bytes_to_check);
                    }
                    else
                    {
                        ret_value = xnl_decode_message(XNL_DATA_MSG_OPCODE_000B, bytes_to_check);
                    }
                    if (ret_value == xnl_return_value_t.XNL_FAILURE)
                    {
                        // A failure that has also cleared authentication means a master status
                        // broadcast arrived and xnl_decode_message ran xnl_reset. The handshake
                        // then restarts at the auth key request with a fresh enumeration timer,
                        // skipping the master status step.
                        if (!device.is_xnl_authentication_complete)
                        {
                            xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);
                            xnl_config.xnl_schedule_timer(xnl_config.XNL_ENUM_COMPLETE_TIMER, xnl_config.XNL_ENUM_COMPLETE_TIMER_VALUE);
                            xnl_reauthentication();
                        }
                    }
                    else
                    {
                        // Any non-failure result, including XNL_UNUSUAL_REQ, cancels the parse
                        // timer.
                        xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);
                    }
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Reads the 12-byte header through xnl_config, then handles the message by its actual
        /// opcode, not the expected one. Some branches still check expected_opcode. Any bytes of
        /// the bytes_to_check message left unread are discarded at the end. The result is
        /// XNL_FAILURE unless a branch sets something else, including when an exception is caught.
        /// </summary>
        private xnl_return_value_t xnl_decode_message(ushort expected_opcode, ushort bytes_to_check)
        {
            ushort opcode;
            byte data_msg_type;
            ushort dest_address;
            ushort src_address;
            ushort payload_size;
            byte flags;
            ushort transaction_id;
            // Tracks how many bytes of the message have been read. It starts past the header, and
            // each branch adds what it consumed.
            ushort payload_index = XNL_HEADER_SIZE; // xnl header length
            byte temp_byte;
            Queue<byte> temp_queue = new Queue<byte>();
            xnl_return_value_t return_value = xnl_return_value_t.XNL_FAILURE;

            try
            {
                opcode = xnl_config.xnl_rx_get_2bytes();
                data_msg_type = xnl_config.xnl_rx_read_1byte();
                flags = xnl_config.xnl_rx_read_1byte();
                dest_address = xnl_config.xnl_rx_get_2bytes();
                src_address = xnl_config.xnl_rx_get_2bytes();
                transaction_id = xnl_config.xnl_rx_get_2bytes();
                payload_size = xnl_config.xnl_rx_get_2bytes();
                switch (opcode)
                {
                    case XNL_MASTER_STATUS_BRDCAST_OPCODE_0002:
                        if (data_msg_type == XNL_DATA_MSG_BRDCST) // This opcode is broadcast only
                        {
                            xnl_config.xnl_cancel_timer(xnl_config.XNL_DEVICE_MASTER_STATUS_QUERY_TIMER);
                            device.master_address = src_address;
                            // After a master broadcast, any data request with a flags value below
                            // 255 counts as a new message.
                            device.rx_flag = XNL_RX_FLAG_RESET;
                            if (expected_opcode == opcode)
                            {
                                return_value = xnl_return_value_t.XNL_SUCCESS;
                            }
                            else // no match
                            {
                                // Only the data and ACK opcodes (0x000B, 0x000C) are expected once
                                // messaging is active, so a master broadcast arriving then forces
                                // xnl_reset and a new authentication.
                                if (expected_opcode >= XNL_DATA_MSG_OPCODE_000B) xnl_reset();
                                return_value = xnl_return_value_t.XNL_FAILURE;
                            }
                        }
                        break;
                    case XNL_DEVICE_AUTH_KEY_REPLY_OPCODE_0005:
                        // Accepted only when it is expected, broadcast-typed, sent by the master
                        // recorded from the status broadcast, and exactly 10 payload bytes long.
                        if (opcode == expected_opcode && data_msg_type == XNL_DATA_MSG_BRDCST && src_address == device.master_address && payload_size == XNL_DEVICE_AUTH_KEY_REPLY_PAYLOAD)
                        {
                            temp_xnl_dev_address = xnl_config.xnl_rx_get_2bytes();
                            ushort u0 = xnl_config.xnl_rx_get_2bytes();
                            ushort u1 = xnl_config.xnl_rx_get_2bytes();
                            ushort u2 = xnl_config.xnl_rx_get_2bytes();
                            ushort u3 = xnl_config.xnl_rx_get_2bytes();

                            // Each pair of words is packed high word first: u0 = 0x1234 and u1 =
                            // 0x5678 give 0x12345678.
                            unencrypted_auth_value_array_glb[0] = u0;
                            unencrypted_auth_value_array_glb[0] = unencrypted_auth_value_array_glb[0] << 16;
                            unencrypted_auth_value_array_glb[0] = unencrypted_auth_value_array_glb[0] | u1;

                            unencrypted_auth_value_array_glb[1] = u2;
                            unencrypted_auth_value_array_glb[1] = unencrypted_auth_value_array_glb[1] << 16;
                            unencrypted_auth_value_array_glb[1] = unencrypted_auth_value_array_glb[1] | u3;

                            // 12 + 10 = 22 equals the framed size, so nothing is discarded
                            // afterwards.
                            payload_index += XNL_DEVICE_AUTH_KEY_REPLY_PAYLOAD;
                            return_value = xnl_return_value_t.XNL_SUCCESS;

                        }
                        else // no match
                        {
                            return_value = xnl_return_value_t.XNL_FAILURE;
                        }
                        break;

                    case XNL_DEVICE_CONN_REPLY_OPCODE_0007:
                        if (opcode == expected_opcode)
                        {
                            // Validated the packet
                            if (data_msg_type == XNL_DATA_MSG_BRDCST && dest_address == temp_xnl_dev_address && src_address == device.master_address && payload_size == XNL_DEVICE_CONN_REPLY_PAYLOAD)
                            {
                                if (flags == XNL_FLAGS_ACK_NOT_REQUIRED)
                                {
                                    device.is_ack_feature_enabled = false;
                                }
                                else
                                {
                                    device.is_ack_feature_enabled = true;
                                }

                                byte connection_status = xnl_config.xnl_rx_read_1byte();
                                if (connection_status == XNL_CONN_SUCCESS)
                                {
                                    device.is_xnl_authentication_complete = true;
                                }
                                else
                                {
                                    device.is_xnl_authentication_complete = false;
                                }

                                // Only the low byte of tx_transaction_id_base matters; the ACK
                                // check later shifts it into the high byte of the expected
                                // transaction id.
                                device.tx_transaction_id_base = xnl_config.xnl_rx_read_1byte();
                                device.address = xnl_config.xnl_rx_get_2bytes();

                                // Status 1 + base 1 + address 2 = 4 bytes read, so payload_index
                                // becomes 16; of the 26-byte message, the last 10 bytes are
                                // discarded below.
                                payload_index += 4;
                                return_value = xnl_return_value_t.XNL_SUCCESS;
                            }
                            else
                            {
                                return_value = xnl_return_value_t.XNL_FAILURE;
                            }
                        }
                        else
                        {
                            return_value = xnl_return_value_t.XNL_FAILURE;
                        }
                        break;

                    case XNL_DATA_MSG_OPCODE_000B:
                        // A data message before authentication returns XNL_UNUSUAL_REQ, which the
                        // handshake state machine ignores.
                        if (device.is_xnl_authentication_complete)
                        {
                            // A request counts as new when its flags differ from the last accepted
                            // request's flags; an equal flags value is treated as a retransmission
                            // by the next branch.
                            if (data_msg_type == XNL_DATA_MSG_REQUEST && device.rx_flag != flags && (dest_address == device.address || dest_address == XNL_BROADCAST_ADDRESS))
                            {
                                xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);
                                // Messages from the master are stored as source 0, so only
                                // messages from other devices keep their address.
                                if (src_address == device.master_address)
                                {
                                    device.src_address = XNL_ADDRESS_NOT_ASSIGNED;
                                }
                                else
                                {
                                    device.src_address = src_address;
                                }
                                device.rx_flag = flags;
                                device.rx_transaction_id = transaction_id;

                                // Send Acknowledgement
                                if (device.is_ack_feature_enabled)
                                {
                                    xnl_msg_data_msg_ack.xnl_tx_data_msg_ack();
                                }

                                // Process the actual XCMP message 
                                temp_queue.Clear();

                                // Copies the first payload_size bytes currently queued in
                                // xnl_receive_array_glb; these bytes are then discarded from the
                                // receive buffer through xnl_config.
                                for (int i = 0; i < payload_size; i++)
                                {
                                    temp_queue.Enqueue(xnl_receive_array_glb.ToArray()[i]);
                                }
                                if (device.is_xcmp_authentication_complete)
                                {
                                    // If init is already completed, redirect to RX XCMP queue
                                    xcmp.xcmp_process_message(temp_queue, payload_size);
                                }
                                else
                                {
                                    // A non-zero result from xcmp_process_init counts as progress,
                                    // but XCMP init is reported complete only once the xcmp
                                    // authentication flag is set. A zero result cancels the
                                    // enumeration timer and reinitialises everything.
                                    if (xcmp.xcmp_process_init(temp_queue, payload_size) != 0)
                                    {
                                        if (device.is_xcmp_authentication_complete)
                                        {
                                            xnl_config.xnl_cancel_timer(xnl_config.XNL_ENUM_COMPLETE_TIMER);
                                            xnl_config.xnl_xcmp_init_complete();
                                        }
                                    }
                                    else
                                    {
                                        // Reset as expected response not received.
                                        xnl_config.xnl_cancel_timer(xnl_config.XNL_ENUM_COMPLETE_TIMER);
                                        radio_xnl_xcmp_manager_init();
                                    }
                                }

                                temp_byte = xnl_config.xnl_get_xcmp_msg_type();
                                // When the XCMP message type's high nibble is non-zero, the stored
                                // source address is cleared.
                                if ((temp_byte & XCMP_MSG_TYPE_MASK) > 0)
                                {
                                    device.src_address = XNL_ADDRESS_NOT_ASSIGNED;
                                }
                                xnl_config.xnl_buffer_discard_bytes(payload_size);
                                payload_index += payload_size;
                                return_value = xnl_return_value_t.XNL_SUCCESS;
                            }
                            else if (data_msg_type == XNL_DATA_MSG_REQUEST && device.rx_flag == flags && (dest_address == device.address || dest_address == XNL_BROADCAST_ADDRESS))
                            {
                                // ACK was not received so the message was sent again, so retransmit the ACK
                                if (device.is_ack_feature_enabled)
                                {
                                    // The sender repeated a request with the same flags, so the
                                    // earlier ACK is assumed lost. It is resent, and the result is
                                    // XNL_SUCCESS only when ACKs are enabled.
                                    xnl_msg_data_msg_ack.xnl_tx_data_msg_ack();
                                    return_value = xnl_return_value_t.XNL_SUCCESS;
                                }
                                else
                                {
                                    return_value = xnl_return_value_t.XNL_FAILURE;
                                }
                            }
                            else // No Match
                            {
                                return_value = xnl_return_value_t.XNL_FAILURE;
                            }
                        }
                        else
                        {
                            return_value = xnl_return_value_t.XNL_UNUSUAL_REQ;
                        }
                        break;
                    case XNL_DATA_MSG_ACK_OPCODE_000C:
                        if (device.is_xnl_authentication_complete)
                        {
                            // Messages failing these checks keep the default XNL_FAILURE. With
                            // authentication still complete, the idle state machine takes no
                            // action on that.
                            if (src_address == device.master_address && data_msg_type == XNL_DATA_MSG_REPLY && dest_address == device.address && payload_size == XNL_NO_PAYLOAD)
                            {
                                if (device.is_ack_feature_enabled && device.is_ack_pending)
                                {
                                    // The expected id combines the base with the previous counter
                                    // value. With base 0x05 and transaction_id_counter 3, the ACK
                                    // must carry 0x0502, or else match the id of the last received
                                    // request.
                                    temp_byte = (byte)(device.transaction_id_counter - 1);
                                    if ((((device.tx_transaction_id_base & 0x00FF) << 8 | temp_byte) == transaction_id) ||
                                         (device.rx_transaction_id == transaction_id))
                                    {
                                        xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_ACK_TIMER);
                                        device.is_ack_pending = false;
                                        device.retry_counter = 0;
                                        device.retry_message_size = 0;
                                        xnl_config.xnl_tx_clr_msg_retry_buffer();
                                    }
                                }
                                // SUCCESS is returned even when no ACK was pending or the id did
                                // not match; in that case the pending send and its retry state
                                // stay untouched.
                                return_value = xnl_return_value_t.XNL_SUCCESS;
                            }
                        }
                        else
                        {
                            return_value = xnl_return_value_t.XNL_UNUSUAL_REQ;
                        }
                        break;
                    case XNL_DEVICE_SYSMAP_BRDCAST_OPCODE_0009:
                        // The sysmap is parsed in every state, but the result is SUCCESS only when
                        // it was the expected opcode.
                        save_sysmap_info();
                        payload_index += payload_size;
                        return_value = (expected_opcode == opcode) ? xnl_return_value_t.XNL_SUCCESS : xnl_return_value_t.XNL_UNUSUAL_REQ;
                        break;
                }
                // Realigns the receive buffer to the next message. A rejected auth key reply (22
                // bytes, payload_index 12) discards its 10 payload bytes here.
                if (payload_index < bytes_to_check)
                {
                    xnl_config.xnl_buffer_discard_bytes((ushort)(bytes_to_check - payload_index));
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
            return return_value;
        }

        /// <summary>
        /// Payload is a 2-byte entry count followed by 5 bytes per entry (identifier 2, address 2,
        /// level 1). Entries are appended, so repeated broadcasts add to the list until xnl_init
        /// replaces it.
        /// </summary>
        private void save_sysmap_info()
        {
            ushort sysmap_no_entries;
            try
            {
                sysmap_no_entries = xnl_config.xnl_rx_get_2bytes();
                for (int loop_var = 0; loop_var < sysmap_no_entries; loop_var++)
                {
                    sysmap_t sysmap_temp = new sysmap_t();
                    sysmap_temp.logical_identifier = xnl_config.xnl_rx_get_2bytes();
                    sysmap_temp.xnl_address = xnl_config.xnl_rx_get_2bytes();
                    sysmap_temp.authentication_level = xnl_config.xnl_rx_read_1byte();
                    device.sysmap_info.Add(sysmap_temp);
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion

        #region Public Methods
        //XNL Device Message Timer Callbacks
        public static void xnl_timer_data_msg_ack_expiry()
        {
            // Fires when a sent data message has not been acknowledged in time; the retry decision
            // is made in xnl_data_msg_retry_handler.
            try
            {
                xnl_data_msg_retry_handler();
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Abandons whatever message was being framed: the framer returns to hunting for an opcode
        /// high byte and xnl_config drops its pending parser bytes.
        /// </summary>
        public static void xnl_parsing_timer_expiry()
        {
            try
            {
                xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER);
                device.hw_state = device_state_t.WAITING_FOR_XNL_OPCODE_HI;
                device.payload_counter = 0;
                device.payload_size = 0;
                lock (device.hw_complete_msg) device.hw_complete_msg.Clear();
                xnl_config.xnl_drop_parser_bytes();
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Enumeration took too long, so all device state is rebuilt from scratch and the master
        /// status query restarts if enabled.
        /// </summary>
        public static void xnl_timer_enum_complete_expiry()
        {
            try
            {
                xnl_init();
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Restarts the handshake from the auth key request, keeping the known master address and
        /// skipping the master status step.
        /// </summary>
        private void xnl_reauthentication()
        {
            try
            {
                xnl_msg_device_auth_key.xnl_tx_device_auth_key_request_msg();
                device.state = xnl_states_t.WAITING_FOR_DEVICE_KEY_REPLY_MSG;
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Allows up to 5 resends while an ACK is pending. The counter goes 0 to 5 across five
        /// expiries; the sixth expiry, or any expiry with nothing pending, gives up and clears the
        /// retry state.
        /// </summary>
        private static void xnl_data_msg_retry_handler()
        {
            try
            {
                if ((device.retry_counter < 5) && device.is_ack_pending)
                {
                    // there could be multiple retry requests without response or acknowledgement from the application.
                    // Maximum number of retries is 5 in order to release the bus.
                    device.retry_counter++;
                    xnl_config.xnl_tx_send_retry_msg();

                    // Re-schedule ACK timeout
                    xnl_config.xnl_cancel_timer(xnl_config.XNL_MSG_ACK_TIMER);
                    xnl_config.xnl_schedule_timer(xnl_config.XNL_MSG_ACK_TIMER, xnl_config.XNL_MSG_ACK_TIMER_VALUE);
                }
                else
                {
                    // empty out the transmit buffer and wait for application to initiate further communication.
                    xnl_config.xnl_data_msg_retries_expired();
                    // Clearing these lets the next outgoing data message start a fresh retry
                    // cycle.
                    device.retry_counter = 0;
                    xnl_config.xnl_tx_clr_msg_retry_buffer();
                    device.is_ack_pending = false;
                    device.retry_message_size = 0;
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Sends a master query and re-arms its timer, repeating only while the device is still
        /// waiting for a master status broadcast; the broadcast's decoder cancels the timer.
        /// </summary>
        public static void send_xnl_master_query_msg()
        {
            try
            {
                if (device.state == xnl_states_t.WAITING_FOR_MASTER_STATUS_BRDCST_MSG)
                {
                    // Buffers are reset before every query, so partial data from before the query
                    // is not framed afterwards.
                    xnl_config.xnl_buffer_init();
                    xnl_msg_device_master_query.xnl_tx_device_master_query_msg();
                    xnl_config.xnl_schedule_timer(xnl_config.XNL_DEVICE_MASTER_STATUS_QUERY_TIMER, xnl_config.XNL_DEVICE_MASTER_STATUS_QUERY_TIMER_VALUE);
                }
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion

        #region Radio XNL XCMP Manager
        #region Private Methods
        /// <summary>
        /// Full restart: xnl_config buffers first, then all device state; used when the master or
        /// XCMP init responds unexpectedly.
        /// </summary>
        private void radio_xnl_xcmp_manager_init()
        {
            try
            {
                xnl_config.xnl_buffer_init();
                xnl_init();
            }
            catch (Exception ex)
            {
                writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        #endregion
        #endregion

        #region Debug and Simulation
        #region Public Methods
        /// <summary>
        /// System.Diagnostics.Debug.WriteLine is conditional on the DEBUG symbol, so in builds
        /// without it every logged exception and warning is silently dropped.
        /// </summary>
        public static void writeLog(string message)
        {
            System.Diagnostics.Debug.WriteLine(message);
        }
        #endregion
        #endregion
    }
}
