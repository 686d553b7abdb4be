/*
 * Holds the per-device XNL state record and the header layout, and provides static helpers that
 * move bytes between these and the shared queues owned by xnl_device. Outgoing bytes go either
 * straight into xnl_transmit_array_glb or, as a whole message, into a device's hw_tx_buffer.
 * Incoming bytes are pulled one or two at a time from xnl_receive_array_glb, and the two-byte form
 * is assembled most significant byte first. A copy of the last message can be kept in
 * xnl_retry_array_glb and queued again through xnl_send_msg. Four shared timers are armed by
 * xnl_schedule_timer; on expiry each is stopped and handed to xnl_timers.xnl_handle_timers.
 */
using System;
using System.Collections.Generic;
using System.Timers;
using accyUtils;

namespace XnlXcmpDevice
{
    public class xnl_device_struct_t
    {
        public Queue<byte> hw_rx_buffer;
        public List<Queue<byte>> hw_tx_buffer;
        public Queue<byte> hw_complete_msg;
        public List<string> hw_error_msgs;

        public ushort hw_payload_counter;
        public ushort hw_payload_size;
        public ushort hw_message_size;
        
        public bool hw_more_msg_remaining;
        
        public byte received_message_count;

        public device_state_t hw_state;
        
        public UInt16 address;
        public UInt16 master_address;

        public byte tx_transaction_id_base;
        public byte transaction_id_counter;
        public ushort rx_transaction_id;

        public byte rx_flag;
        public byte tx_flag;

        public ushort src_address;
        public ushort retry_message_size;
        public byte retry_counter;

        /// <summary>
        /// One slot per expected message, sized by xnl_device.MAX_EXPECTED_NUMBER_OF_MESSAGES at
        /// construction.
        /// </summary>
        public ushort[] received_message_size = new ushort[xnl_device.MAX_EXPECTED_NUMBER_OF_MESSAGES];
        /// <summary>
        /// Stays null until some other code assigns a queue, so readers must handle null.
        /// </summary>
        public Queue<Queue<byte>> received_messages = null;
        /// <summary>
        /// xnl_send_msg compares a queue against this by reference and does not clear the queue
        /// when they match.
        /// </summary>
        public Queue<byte> retry_buffer_ptr = null;

        public bool is_ack_feature_enabled;
        public bool is_xnl_authentication_complete;
        public bool is_xcmp_authentication_complete;
        public bool is_ack_pending;

        public ushort payload_counter;
        public ushort payload_size;

        public xnl_states_t state;
        public xcmp_states_t xcmp_state;
   
        public List<sysmap_t> sysmap_info;
        public List<device_status_info_t> device_status_info;
    }

    public class sysmap_t
    {
        public UInt16 logical_identifier;
        public UInt16 xnl_address;
        public byte authentication_level;
    }

    public class device_status_info_t
    {
        public byte device_type;
        public UInt16 device_status;
        public byte dev_descr_size;
        public byte[] device_descriptor;
    }

    public class xnl_header_t
    {
        public UInt16 opcode;               // 0-1 Opcode
        public byte protocol_id;            // 2: Protocol Id
        public byte xnl_flags;              // 3: XNL Flags
        public UInt16 destination_address;  // 4-5 Destination Address
        public UInt16 source_address;       // 6-7 Source Address
        public UInt16 transaction_id;       // 8-9 Transaction Id
        public UInt16 payload_length;       // 10-11 Payload Length

        /// <summary>
        /// Writes each field at the fixed offset named beside it. The array length comes from
        /// xnl_device.XNL_HEADER_SIZE, so that size must be at least 12 to hold the payload_length
        /// field at offsets 10-11.
        /// </summary>
        public byte[] ToByteArray()
        {
            byte[] returnval = new byte[xnl_device.XNL_HEADER_SIZE];

            AccyUtils.writeUInt16(returnval, 0, opcode);
            AccyUtils.writeByte(returnval, (uint)2, protocol_id);
            AccyUtils.writeByte(returnval, (uint)3, xnl_flags);
            AccyUtils.writeUInt16(returnval, (uint)4, destination_address);
            AccyUtils.writeUInt16(returnval, (uint)6, source_address);
            AccyUtils.writeUInt16(returnval, (uint)8, transaction_id);
            AccyUtils.writeUInt16(returnval, (uint)10, payload_length);
            return (returnval);
        }
    }

    public class xnl_config
    {
        #region constants
        public const byte  XNL_RX_BUFFER_SIZE = 0xff;
        public const byte  XNL_TX_BUFFER_SIZE = 0xff;
        public const byte  XNL_RETRY_BUFFER_SIZE = 50;
        public const UInt16 XNL_DEVICE_CONN_REQUEST_PREFERRED_XNL_ADDRESS = 0x0000;
        public const byte XNL_DEVICE_CONN_REQUEST_DEVICE_TYPE_ACCY = 0x09;
        public const UInt16 XNL_DEVICE_MASTER_STATUS_QUERY_TIMER_VALUE = 500;
        public const UInt16 XNL_MSG_ACK_TIMER_VALUE = 500;
        public const UInt16 XNL_ENUM_COMPLETE_TIMER_VALUE = 7000;
        public const UInt16 XNL_MSG_PARSE_COMPLETE_TIMER_VALUE = 250;

        #endregion

        #region globals
        /// <summary>
        /// These timers are static and shared by all devices. The expiry path passes the Timer
        /// instance itself along, so the handler can tell the four timers apart only by reference.
        /// </summary>
        public static System.Timers.Timer XNL_DEVICE_MASTER_STATUS_QUERY_TIMER = new System.Timers.Timer();
        public static System.Timers.Timer XNL_MSG_ACK_TIMER = new System.Timers.Timer();
        public static System.Timers.Timer XNL_ENUM_COMPLETE_TIMER = new System.Timers.Timer();
        public static System.Timers.Timer XNL_MSG_PARSE_COMPLETE_TIMER = new System.Timers.Timer();
        #endregion

        /// <summary>
        /// The Elapsed handler is attached once per timer, so each expiry is handled once.
        /// </summary>
        public static void xnl_schedule_timer(Timer timer, int delay)
        {
            // Interval is in milliseconds. Setting it before Start means each call re-arms the
            // timer with the new delay.
            timer.Interval = delay;
            timer.Elapsed -= xnlTimer_Tick;
            timer.Elapsed += xnlTimer_Tick;
            timer.Start();
        }

        /// <summary>
        /// With no SynchronizingObject set, Elapsed can run on a thread-pool thread, not the
        /// caller's thread.
        /// </summary>
        private static void xnlTimer_Tick(object sender, ElapsedEventArgs args) => xnlTimer_Elapsed((Timer)sender);

        public static void xnl_cancel_timer(Timer timer)
        {
            timer.Stop();
        }

        /// <summary>
        /// Executed when timer is expired 
        /// </summary>
        private static void xnlTimer_Elapsed(Timer timer)
        {
            // Stopping here makes each schedule fire once, even though AutoReset is left at its
            // default of true.
            timer.Stop();
            xnl_timers.xnl_handle_timers(timer);
        }


        /// <summary>
        /// Appends the header bytes and then the payload bytes, bounded by the sizes passed in and
        /// not by the array lengths. A size larger than its array throws part way through; the
        /// exception is logged and the bytes already enqueued stay in the queue.
        /// </summary>
        public static void xnl_tx_buffer(byte[] xnl_msg_ptr, UInt16 xnl_msg_size, byte[] payload_ptr, UInt16 payload_size)
        {
            try
            {
                for (int i = 0; i < xnl_msg_size; i++)
                {
                    // The lock is taken around each single Enqueue, not around the whole message.
                    lock (xnl_device.xnl_transmit_array_glb)
                    {
                        xnl_device.xnl_transmit_array_glb.Enqueue(xnl_msg_ptr[i]);
                    }
                }


                for (int i = 0; i < payload_size; i++)
                {
                    lock (xnl_device.xnl_transmit_array_glb)
                    {
                        xnl_device.xnl_transmit_array_glb.Enqueue(payload_ptr[i]);
                    }
                }

            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);   
            }
        }

        /// <summary>
        /// Copy TX data to device buffer and enqueue buffer to TX queue
        /// </summary>
        public static success_failure_t xnl_send_msg(xnl_device_struct_t hw_device, Queue<byte> data_tx_ptr, UInt16 data_tx_length)
        {

            // A null data_tx_ptr makes the Queue constructor throw, which ends in the catch and
            // returns FAILURE.
            try
            {
                lock (hw_device.hw_tx_buffer)
                {
                    // Queues a copy, so clearing the source afterwards does not affect what is
                    // sent.
                    hw_device.hw_tx_buffer.Add(new Queue<byte>(data_tx_ptr));
                }

                // The source queue is emptied after copying unless it is the retry buffer, which
                // must keep its bytes for a possible resend.
                if (data_tx_ptr != hw_device.retry_buffer_ptr)
                {
                    data_tx_ptr.Clear(); //Removing all elements (clearing queue)
                }

                return success_failure_t.SUCCESS;
                
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                return success_failure_t.FAILURE;
            }
        }

        public static byte xnl_rx_read_1byte()
        {
            try
            {
                lock (xnl_device.xnl_receive_array_glb)
                {
                    // On an empty queue Dequeue throws; the catch then returns 0, so a 0 result
                    // can mean either a real zero byte or no data.
                    return xnl_device.xnl_receive_array_glb.Dequeue();
                }

            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                return 0;
            }
        }

        public static UInt16 xnl_rx_get_2bytes()
        {
            byte readValue = 0;
            UInt16 returnVal = 0;

            try
            {
                // The first byte becomes the high byte. For example, 0x12 followed by 0x34 gives
                // 0x1234.
                readValue = xnl_rx_read_1byte();
                returnVal = readValue;
                returnVal = (ushort)(returnVal << 8);
                readValue = xnl_rx_read_1byte();
                returnVal = (ushort)(returnVal | readValue);
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
            return returnVal;
        }

        public static void xnl_buffer_discard_bytes(UInt16 count)
        {
            try
            {
                // Clamps to what is queued. For example, a count of 10 with 4 bytes present
                // removes 4 bytes and does not throw.
                if (count > xnl_device.xnl_receive_array_glb.Count)
                {
                    count = (ushort)xnl_device.xnl_receive_array_glb.Count;
                }

                for (int i = 0; i < count; i++)
                {
                    xnl_device.xnl_receive_array_glb.Dequeue();
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
        
        public static void xnl_drop_parser_bytes()
        {
            try
            {
                // Throws away every buffered receive byte, including any partly parsed message.
                xnl_device.xnl_receive_array_glb.Clear();
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        private Byte xnl_rx_check2bytes(ushort value)
        {
            try
            {
                UInt16 checkValue = 0; 

                // Consumes two bytes whether or not they match, so on a mismatch the caller has
                // already lost them.
                checkValue = xnl_rx_get_2bytes();

                if (checkValue == value)
                    return 1;
                else
                    return 0;
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                return 0;
            }
        }

        public static byte xnl_get_xcmp_msg_type()
        {
            return 0;
        }

        public static void xnl_buffer_init()
        {
            try
            {
                // Empties the receive, transmit and retry queues together.
                xnl_device.xnl_receive_array_glb.Clear();
                xnl_device.xnl_transmit_array_glb.Clear();
                xnl_device.xnl_retry_array_glb.Clear();
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Clear retry message Buffer.
        /// </summary>
        public static void xnl_tx_clr_msg_retry_buffer()
        {
            try
            {
                xnl_device.xnl_retry_array_glb.Clear();
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Copy the data from xnl_message_ptr to the Retry buffer.
        /// </summary>
        public static void xnl_tx_copy_to_retry_buffer(byte[] xnl_msg_retry_ptr, UInt16 length)
        {
            try
            {

                // Clearing first leaves the retry buffer holding only the most recent message.
                xnl_tx_clr_msg_retry_buffer();
                
                // A length larger than the array throws after some bytes are copied; the catch
                // logs it and leaves the buffer partly filled.
                for (int index = 0; index < length; index++)
                {
                    xnl_device.xnl_retry_array_glb.Enqueue(xnl_msg_retry_ptr[index]);
                }

            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        public static void xnl_tx_send_retry_msg()
        {
            try
            {
                // Passes the shared retry queue itself. It keeps its contents after queuing only
                // if device.retry_buffer_ptr refers to this same queue; otherwise xnl_send_msg
                // clears it.
                xnl_send_msg(xnl_device.device, xnl_device.xnl_retry_array_glb, (ushort)xnl_device.xnl_retry_array_glb.Count);
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }

        public static void xnl_xcmp_init_complete()
        {
        }

        public static void xnl_init_complete()
        {
        }

        private void received_xnl_reset()
        {
        }

        public static void xnl_data_msg_retries_expired()
        {
        }

        private void xnl_write_system_log(byte log)
        {
        }
    }
}
