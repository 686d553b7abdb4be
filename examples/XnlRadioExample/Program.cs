// Example: finds the radio through ZaltaVex (setting INTHEHAND_DEVICES), connects, asks for XCMP mode,
// feeds each received chunk to xnl_device and sends what it queues in hw_tx_buffer back over the link,
// as the Audio page of 005 does; once the XCMP device-init is complete it asks the radio for its
// software version (XCMP 000F, type 00) and prints the reply.
using System;
using System.Linq;
using System.Text;
using System.Threading;
using accyUtils;
using XnlXcmpDevice;
using zaltaVex;

public static class Program
{
    static readonly ZaltaVex link = new ZaltaVex();
    static readonly xnl_device xnl = new xnl_device(false);
    /// <summary>
    /// Received writes this and Main's wait loops poll it, hence volatile. The starting value
    /// CMD_SET_HF matches no case in Received, so chunks that arrive before Main moves to
    /// GET_MODEL_NAME are dropped.
    /// </summary>
    static volatile AccyUtils.Bluetooth.States state = AccyUtils.Bluetooth.States.CMD_SET_HF;
    /// <summary>
    /// Stays null until Received sees a chunk whose hex text holds 800F; Main waits on it and then
    /// reads that chunk whole.
    /// </summary>
    static volatile byte[] versionReply;

    public static int Main()
    {
        if (!ZaltaVex.BluetoothIsEnabled())
        {
            Console.WriteLine("Bluetooth is off: no Bluetooth stack was found (setting INTHEHAND_DEVICES).");
            return 1;
        }
        // First throws if discovery returns no device, so a missing radio ends Main with an
        // exception rather than a return code.
        var radio = ZaltaVex.DiscoverDevices(true, true, false, false).First();
        Console.WriteLine("Radio: " + radio.DeviceName + " [" + AccyUtils.MacWithColons(radio.DeviceAddress.ToString()) + "]");
        link.BluetoothConnect(radio.DeviceAddress, Received);
        if (link.Client == null || !link.Client.Connected)
        {
            Console.WriteLine("Cannot connect to the radio.");
            return 1;
        }
        xnl.xnl_init_component();
        // The state is set before the AT command goes out, so the reply is handled by the
        // GET_MODEL_NAME case.
        state = AccyUtils.Bluetooth.States.GET_MODEL_NAME;
        link.SendBluetoothMessage(AccyUtils.Bluetooth.AT_CGMM);
        // Waits at most 50 × 100 ms, about 5 s, for Received to walk the states up to IDLE.
        for (int i = 0; i < 50 && state != AccyUtils.Bluetooth.States.IDLE; i++)
            Thread.Sleep(100);
        if (state != AccyUtils.Bluetooth.States.IDLE)
        {
            Console.WriteLine("Unable to authenticate with the radio.");
            return 1;
        }
        Console.WriteLine(string.Format("XNL address {0:X4}, sysmap: {1}", xnl_device.device.address,
            string.Join(", ", xnl_device.device.sysmap_info.Select(s => string.Format("{0:X4} at {1:X4}", s.logical_identifier, s.xnl_address)))));

        xnl_msg_data_msg.xnl_tx_data_msg(xnl_device.XNL_DATA_MSG_REQUEST, new byte[] { 0x00, 0x0F, 0x00 }, 3);
        // The request is only queued in hw_tx_buffer; SendQueued puts it on the link, and Main
        // then waits up to 20 × 100 ms for the reply.
        SendQueued();
        for (int i = 0; i < 20 && versionReply == null; i++)
            Thread.Sleep(100);
        // Byte 14 of the reply is printed as the result and bytes 15 to the end as ASCII text, so
        // a 20-byte chunk gives 5 characters.
        Console.WriteLine(versionReply == null ? "No version reply." : string.Format("Radio version reply: result {0}, \"{1}\"",
            versionReply[14], Encoding.ASCII.GetString(versionReply, 15, versionReply.Length - 15)));
        link.BTConnectionCleanup();
        return versionReply == null ? 1 : 0;
    }

    static void Received(byte[] chunk)
    {
        string text = Encoding.ASCII.GetString(chunk);
        switch (state)
        {
            case AccyUtils.Bluetooth.States.GET_MODEL_NAME:
                if (text.Contains("NIBBLER+XCMP"))
                {
                    Console.WriteLine("Model: " + text.Trim());
                    state = AccyUtils.Bluetooth.States.CMD_SET_XCMP_MODE_0;
                    link.SendBluetoothMessage(AccyUtils.Bluetooth.AT_XCMP_0);
                }
                break;
            case AccyUtils.Bluetooth.States.CMD_SET_XCMP_MODE_0:
                // Trim drops surrounding line ends, so a reply such as "\r\nOK\r\n" still counts.
                if (text.Trim().StartsWith("OK"))
                    state = AccyUtils.Bluetooth.States.CMD_XCMP_MODE_SPECIFIC;
                break;
            case AccyUtils.Bluetooth.States.CMD_XCMP_MODE_SPECIFIC:
            case AccyUtils.Bluetooth.States.IDLE:
                // In both XCMP states each chunk goes to the parser, and whatever it queued in
                // answer is sent at once.
                xnl.xnl_xcmp_data_parser(chunk, (ushort)chunk.Length);
                SendQueued();
                // The chunk that completes authentication only moves the state to IDLE; it is not
                // also tested for the version reply.
                if (state == AccyUtils.Bluetooth.States.CMD_XCMP_MODE_SPECIFIC && xnl_device.device.is_xcmp_authentication_complete)
                {
                    Console.WriteLine("XCMP device-init complete.");
                    state = AccyUtils.Bluetooth.States.IDLE;
                }
                else if (AccyUtils.ByteArrayToHexString(chunk).Contains("800F"))
                    versionReply = chunk;
                break;
        }
    }

    static void SendQueued()
    {
        // Main and Received both call SendQueued, so locking the buffer keeps the two callers from
        // sending or clearing it at once.
        lock (xnl_device.device.hw_tx_buffer)
        {
            foreach (var frame in xnl_device.device.hw_tx_buffer)
                link.SendBluetoothMessage(frame.ToArray());
            // Clearing after the sends means each queued frame goes out once.
            xnl_device.device.hw_tx_buffer.Clear();
        }
    }
}
