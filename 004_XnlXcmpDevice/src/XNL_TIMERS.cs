/*
 * Routes a fired timer to its xnl_device handler by comparing it with the four timers held in
 * xnl_config: master status query, data message ack, enumeration complete and message parse
 * complete. A timer that matches none of them is ignored. Any exception from a handler is logged
 * rather than passed back to the timer.
 */
using System;
using System.Timers;

namespace XnlXcmpDevice
{
    public class xnl_timers
    {
        public static void xnl_handle_timers(System.Timers.Timer timer)
        {
            try
            {
                // System.Timers.Timer does not override Equals, so each test matches only the same
                // instance held in xnl_config.
                if (timer.Equals(xnl_config.XNL_DEVICE_MASTER_STATUS_QUERY_TIMER))
                {
                    xnl_device.send_xnl_master_query_msg();
                }
                else if (timer.Equals(xnl_config.XNL_MSG_ACK_TIMER))
                {
                    xnl_device.xnl_timer_data_msg_ack_expiry();
                }
                else if (timer.Equals(xnl_config.XNL_ENUM_COMPLETE_TIMER))
                {
                    xnl_device.xnl_timer_enum_complete_expiry();
                }
                else if (timer.Equals(xnl_config.XNL_MSG_PARSE_COMPLETE_TIMER))
                {
                    xnl_device.xnl_parsing_timer_expiry();
                }
            }
            catch (Exception ex)
            {
                xnl_device.writeLog(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
        }
    }
}
