/*
 * Connects to an accessory over a serial port or to a radio over Bluetooth, then reads, sets,
 * uploads and erases an audio profile. Receive callbacks validate replies and drop them into the
 * shared deviceInfo field: ReadUSBData passes serial data to ProcessUSBData, and
 * ProcessBluetoothData handles Bluetooth data. Each button handler clears deviceInfo, sends a
 * request, then polls that field in sleep loops until it fills or the tries run out. On Bluetooth,
 * connect drives ProcessBluetoothData through an AT handshake into XCMP authentication,
 * RequestInfoFromRadio gathers device details, and requests leave through
 * xnl_device.device.hw_tx_buffer, which is flushed under a lock. A connect must come before every
 * action, and each action passes an access step first.
 */
using accyBT;
using accyUtils;
using apsUtils;
using zaltaVex;
using InTheHand.Net;
using InTheHand.Net.Sockets;
using Microsoft.Win32;
using rs232;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using XnlXcmpDevice;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// Interaction logic for Audio.xaml
    /// </summary>
    public partial class Audio : UserControl, INotifyPropertyChanged
    {
        #region Fields
        /// <summary>
        /// Shown in every error box as "Error 1015: " followed by the exception message, so every
        /// failure caught in this control reports the same code.
        /// </summary>
        private const int PROCEDURE_ERR_CODE = 1015;

        /// <summary>
        /// Set true only by EnableAccess, after a Bluetooth reply whose status byte is zero.
        /// Cleanup, disconnect and the finally blocks of upload and erase reset it, so after any
        /// upload or erase the next action sends the access request again. The serial branches of
        /// the handlers test it but do not set it.
        /// </summary>
        private bool accessGranted = false;
        /// <summary>
        /// Address of the accessory chosen in selectAccyCbo. Every Bluetooth ACMP request and
        /// EnableAccess are sent to it. It stays 0 until a selection matches an entry in
        /// accessoryInfoList.
        /// </summary>
        private ushort xnlAddress = 0;
        /// <summary>
        /// Picks the branch in every handler: the USB value uses the serial port, and any other
        /// value uses the Bluetooth link.
        /// </summary>
        private AccyUtils.ConnectionType connectionType;
        /// <summary>
        /// Supplies the serial port name and the product ID used to look up Main.configInfo on a
        /// USB connect.
        /// </summary>
        private DeviceNode usbNode;
        /// <summary>
        /// Supplies the Bluetooth address passed to zaltaVex.BluetoothConnect.
        /// </summary>
        private GroupNode btNode;

        /// <summary>
        /// Single-slot mailbox between the receive callbacks and the waiting handlers. A sender
        /// sets it to null, transmits, then polls until a callback assigns a new array. A later
        /// reply overwrites an earlier one, so a handler copies it before decoding. ProcessUSBData
        /// also resets it to null for replies in several command groups.
        /// </summary>
        private byte[] deviceInfo = null;
        private rs232Device rs232Device = null;

        private List<BluetoothDeviceInfo> btDeviceList = new List<BluetoothDeviceInfo>();
        /// <summary>
        /// Bluetooth link used for every send and as the source of ProcessBluetoothData callbacks.
        /// Its Client property tells the handlers whether the link is up.
        /// </summary>
        private ZaltaVex zaltaVex = new ZaltaVex();

        /// <summary>
        /// Rebuilt by RequestInfoFromRadio, with one entry per accessory or battery found in the
        /// system map. DisplayInfo and the accessory combo box read it.
        /// </summary>
        private List<AccyUtils.AccessoryInfo> accessoryInfoList = new List<AccyUtils.AccessoryInfo>();
        private List<AccyUtils.RadioInfo> radioInfoList = new List<AccyUtils.RadioInfo>();

        /// <summary>
        /// Handshake state for ProcessBluetoothData. The Bluetooth connect path resets it to
        /// CMD_SET_HF and then waits for IDLE, which is the only state in which Bluetooth replies
        /// are stored in deviceInfo.
        /// </summary>
        private AccyUtils.Bluetooth.States accyState = AccyUtils.Bluetooth.States.CMD_SET_HF;
        /// <summary>
        /// Hex text that the IDLE state and the pollers look for in a reply, such as "800F" for
        /// accessory info requests or "B41D" for ACMP requests. It is set before the request goes
        /// out, so even a fast reply is matched.
        /// </summary>
        private string currentMessage = string.Empty;
        /// <summary>
        /// Chooses the framing. While it holds its initial value, frames go out raw. Any other
        /// value sends them through NiblerEncode, and one other value also runs NiblerDecode on
        /// replies.
        /// </summary>
        private string radioType = "APX";

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Status-bar text element supplied by the host. UpdateStatusBar writes to it, so it must
        /// be assigned before any handler runs.
        /// </summary>
        public TextBlock sbControl;
        /// <summary>
        /// Full path of the custom profile file chosen by Browse. uploadBtn_Click checks it with
        /// File.Exists before opening it.
        /// </summary>
        private string audioProfileName;
        #endregion Fields

        #region Properties

        /// <summary>
        /// Each setter stores the value and raises PropertyChanged with the property's name, so
        /// anything bound to it is refreshed.
        /// </summary>
        public AccyUtils.ConnectionType ConnectionType
        {
            get => connectionType;
            set
            {
                connectionType = value;
                OnPropertyChanged("ConnectionType");
            }
        }
        public DeviceNode UsbNode
        {
            get => usbNode;
            set
            {
                usbNode = value;
                OnPropertyChanged("UsbNode");
            }
        }
        public GroupNode BtNode
        {
            get => btNode;
            set
            {
                btNode = value;
                OnPropertyChanged("BtNode");
            }
        }

        /// <summary>
        /// Set by browseBtn_Click; the upload reads the backing field directly.
        /// </summary>
        public string AudioProfileName
        {
            get => audioProfileName;
            set
            {
                audioProfileName = value;
                OnPropertyChanged("AudioProfileName");
            }
        }
        #endregion Properties

        /// <summary>
        /// Parses incoming XCMP bytes during the Bluetooth handshake and is reinitialised on every
        /// Bluetooth connect. The code drains xnl_device.device.hw_tx_buffer right after each
        /// parse, which is how the frames left there reach the link.
        /// </summary>
        private xnl_device xnl_component = new xnl_device(false);

        #region Constructors
        public Audio()
        {
            InitializeComponent();

            // The profile controls start disabled and are enabled only after a successful connect
            // or accessory selection.
            DisableConfigItems();
        }
        #endregion Constructors

        #region Methods
        /// <summary>
        /// Raises PropertyChanged. Any exception thrown by a subscriber is logged and shown in a
        /// message box instead of propagating into the property setter.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            try
            {
                // Copying the delegate to a local first means an unsubscribe on another thread,
                // between the null check and the call, cannot leave a null delegate to invoke.
                PropertyChangedEventHandler handler = PropertyChanged;
                if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Releases both links. zaltaVex is set to null and not recreated, so call this only
        /// when the control is being discarded. Any later Bluetooth action would find no object.
        /// </summary>
        public void Cleanup()
        {
            // The serial handler is detached and the port closed only while the port reports
            // connected; the field is cleared in either case.
            if (rs232Device != null && rs232Device.isDeviceConnected())
            {
                // Removing with a freshly created delegate works because delegate equality
                // compares target and method, not the delegate instance.
                rs232Device.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);

                AccyUtils.DisconnectRS232(ref rs232Device);
            }

            rs232Device = null;

            // BTConnectionCleanup runs whether or not a Bluetooth link was ever opened.
            zaltaVex.BTConnectionCleanup();
            zaltaVex = null;

            accessGranted = false;
        }
#region Reader methods
        /// <summary>
        /// Serial receive handler. It reads exactly the bytes available at that moment and passes
        /// them to ProcessUSBData. That method keeps no state between calls, so a frame split
        /// across two events is seen as two separate pieces.
        /// </summary>
        private void ReadUSBData(object sender, EventArgs ea)
        {
            try
            {
                int length = 0;
                byte[] message = null;

                // The assignment inside the condition captures BytesToRead once; bytes arriving
                // after that are left for the next event.
                if ((length = ((SerialPort)sender).BytesToRead) > 0)
                {
                    message = new byte[length];
                    ((SerialPort)sender).Read(message, 0, length);

                    if (message != null)
                    {
                        Debug.WriteLine("RX: " + AccyUtils.ByteArrayToHexString(message));

                        ProcessUSBData(message);

                        message = null;
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Scans a received block for frames starting with 0xF8 or 0xFB. A frame is a 2-byte
        /// command, a group byte, a function byte, a 2-byte length, a 2-byte count n, n payload
        /// bytes and a 2-byte CRC. Only command 0xF800 is unpacked: it is rebuilt in msgRx (10 + n
        /// bytes) and its CRC is checked. The group then decides whether deviceInfo gets a copy or
        /// is reset to null.
        /// </summary>
        private void ProcessUSBData(byte[] message)
        {
            try
            {
                byte messageStart = 0;
                byte sf_group = 0;
                byte sf_function = 0;
                ushort command = 0;
                ushort dataLen = 0;
                ushort dataReceived = 0;
                // CRC accumulator passed as the seed to CalculateCRC.
                ushort calcCRC = 0xFFFF;

                int index = 0;
                int bufferLen = message.Length;

                // The loop ends only when the buffer_* helpers bring bufferLen to zero through
                // their ref arguments; each branch below reads at least one byte.
                while (bufferLen > 0)
                {
                    // The peek looks at the next byte without consuming it, so a start byte stays
                    // in place for the 16-bit command read below.
                    if (AccyUtils.buffer_peek_u8(message, ref index, ref bufferLen, ref messageStart) == 0 &&
                        (messageStart == 0xF8 || messageStart == 0xFB))
                    {
                        // Reads the start byte and the byte after it as one 16-bit command. Any
                        // command other than 0xF800 is consumed and ignored, and scanning resumes
                        // after it.
                        AccyUtils.buffer_read_u16(message, ref index, ref bufferLen, ref command);

                        switch (command)
                        {
                            case 0xF800:
                                AccyUtils.buffer_read_u8(message, ref index, ref bufferLen, ref sf_group);
                                AccyUtils.buffer_read_u8(message, ref index, ref bufferLen, ref sf_function);

                                // The count n (dataReceived) sets how many payload bytes follow.
                                // dataLen is copied into msgRx but not used for parsing.
                                AccyUtils.buffer_read_u16(message, ref index, ref bufferLen, ref dataLen);
                                AccyUtils.buffer_read_u16(message, ref index, ref bufferLen, ref dataReceived);

                                // Rebuilt frame of 8 header bytes, n payload bytes and the 2-byte
                                // CRC. For example, n = 3 gives 13 bytes, the length setBtn_Click
                                // and getBtn_Click expect; n = 5 gives 15 bytes, the length the
                                // upload and erase checks expect. In this layout byte 2 is the
                                // group and byte 8 is the first payload byte.
                                byte[] msgRx = new byte[(10 + dataReceived)];

                                AccyUtils.writeUInt16(msgRx, 0, command);
                                AccyUtils.writeByte(msgRx, 2, sf_group);
                                AccyUtils.writeByte(msgRx, 3, sf_function);
                                AccyUtils.writeUInt16(msgRx, 4, dataLen);
                                AccyUtils.writeUInt16(msgRx, 6, dataReceived);

                                // messageStart is reused here as a one-byte scratch value for each
                                // payload byte.
                                for (int i = 0; i < dataReceived; i++)
                                {
                                    AccyUtils.buffer_read_u8(message, ref index, ref bufferLen, ref messageStart);
                                    AccyUtils.writeByte(msgRx, (i + 8), messageStart);
                                }

                                // The received CRC is stored at msgRx[n + 8], so deviceInfo keeps
                                // the whole frame.
                                ushort temp = 0;
                                AccyUtils.buffer_read_u16(message, ref index, ref bufferLen, ref temp);
                                AccyUtils.writeUInt16(msgRx, (dataReceived + 8), temp);

                                // The CRC covers the first n + 8 bytes, everything before the CRC
                                // field. A mismatch leaves deviceInfo untouched, so a waiting
                                // handler keeps polling until it times out.
                                calcCRC = AccyUtils.CalculateCRC(msgRx, (dataReceived + 8), calcCRC);
                                if (calcCRC == temp)
                                {
                                    switch (sf_group)
                                    {
                                        // These two groups are the only ones whose replies are
                                        // handed to waiting handlers; the handlers inspect byte 2
                                        // to tell them apart.
                                        case (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND:
                                        case (byte)AccyUtils.TestCommands.Commands.GET_AUDIO_PROFILE:
                                            deviceInfo = new byte[msgRx.Length];
                                            Array.Copy(msgRx, 0, deviceInfo, 0, msgRx.Length);
                                            break;
                                        case (byte)AccyUtils.TestCommands.Commands.SET_AUDIO_PROFILE:
                                        case (byte)AccyUtils.TestCommands.Commands.SET_CUNTOM_AUDIO_PROFILE_OEM_MSG:
                                        case (byte)AccyUtils.TestCommands.Commands.BLUETOOTH_SCAN_COMMAND:
                                        case (byte)AccyUtils.TestCommands.Commands.BLUETOOTH_CONNECT_COMMAND:
                                        case (byte)AccyUtils.TestCommands.Commands.BLUETOOTH_DISCONNECT_COMMAND:
                                        case (byte)AccyUtils.TestCommands.Commands.BLUETOOTH_PAIR_COMMAND:
                                        case (byte)AccyUtils.TestCommands.Commands.GET_LEVEL_CAL:
                                        case (byte)AccyUtils.TestCommands.Commands.TRANSMIT_BLOCKING_TONE:
                                        case (byte)AccyUtils.TestCommands.Commands.SET_LEVEL_CAL:
                                        case (byte)AccyUtils.TestCommands.Commands.CHANGE_CHARGER_MODE:
                                        case (byte)AccyUtils.TestCommands.Commands.ADJUST_PWM_LEVEL:
                                        case (byte)AccyUtils.TestCommands.Commands.SET_SOFTWARE_VAR_MSG:
                                        case (byte)AccyUtils.TestCommands.Commands.GET_SOFTWARE_VAR_MSG:
                                        case (byte)AccyUtils.TestCommands.Commands.BLUETOOTH_LINK_COMMAND:
                                        case (byte)AccyUtils.TestCommands.Commands.TRANSMIT_ENCODED_UART:
                                        case (byte)AccyUtils.TestCommands.Commands.GET_LED_PATTERN:
                                        case (byte)AccyUtils.TestCommands.Commands.SET_LED_PATTERN:
                                            // Replies in these groups clear deviceInfo, so a
                                            // waiting handler does not take them as its answer.
                                            deviceInfo = null;
                                            break;
                                    }
                                }
                                break;
                        }
                    }
                    else
                    {
                        // Bytes before a start byte, or after a failed peek, are discarded one at
                        // a time.
                        AccyUtils.buffer_read_u8(message, ref index, ref bufferLen, ref messageStart);
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Bluetooth receive callback and handshake driver; connect also calls it once with null to
        /// start the sequence. START waits for a ring. CMD_SET_HF asks for the model, and
        /// GET_MODEL_NAME chooses the raw or the encoded path. The two mode states wait for OK, and
        /// CMD_XCMP_MODE_SPECIFIC feeds the XCMP parser until authentication completes. IDLE stores
        /// matching replies in deviceInfo.
        /// </summary>
        private void ProcessBluetoothData(byte[] message)
        {
            try
            {
                // A null message is allowed here so connect can call this method to send the first
                // command without waiting for data.
                if (message != null)
                {
                    Debug.WriteLine("RX: " + AccyUtils.ByteArrayToHexString(message));
                }

                switch (accyState)
                {
                    // Waits for text containing "RING" and answers with AT_CKPD; any other data is
                    // ignored.
                    case AccyUtils.Bluetooth.States.START:
                        if (message != null && AccyUtils.ByteArrayToString(message, 0, message.Length).Contains("RING"))
                        {
                            zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.AT_CKPD);
                            accyState = AccyUtils.Bluetooth.States.CMD_SET_HF;
                        }
                        break;
                    // Sends AT_CGMM whatever the message holds, which is why connect can drive
                    // this state with null.
                    case AccyUtils.Bluetooth.States.CMD_SET_HF:
                        zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.AT_CGMM);
                        accyState = AccyUtils.Bluetooth.States.GET_MODEL_NAME;
                        break;
                    // Replies without the expected model marker leave the state unchanged, so the
                    // next message is checked again.
                    case AccyUtils.Bluetooth.States.GET_MODEL_NAME:
                        if (message.Length > 0)
                        {
                            if (AccyUtils.ByteArrayToString(message, 0, message.Length).Trim().Contains("NIBBLER+XCMP"))
                            {
                                // For the initial radioType the raw AT_XCMP_0 command is sent.
                                // Other types first answer OK and then request the encoded mode.
                                if (radioType == "APX")
                                {
                                    zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.AT_XCMP_0);
                                    accyState = AccyUtils.Bluetooth.States.CMD_SET_XCMP_MODE_0;
                                }
                                else
                                {
                                    zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.OK);
                                    zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.AT_NIBBLER_0);
                                    accyState = AccyUtils.Bluetooth.States.CMD_SET_NIBBLER_MODE_0;
                                }
                            }
                        }
                        break;
                    case AccyUtils.Bluetooth.States.CMD_SET_XCMP_MODE_0:
                        // Only the first OK.Length bytes are compared, so trailing data in the
                        // same message is ignored. Nothing is sent on success; the next incoming
                        // message is handled by the XCMP state.
                        if (message.Length > 0 && AccyUtils.ByteArrayToString(message, 0, AccyUtils.Bluetooth.OK.Length).Trim().Contains("OK"))
                        {
                            accyState = AccyUtils.Bluetooth.States.CMD_XCMP_MODE_SPECIFIC;
                        }
                        break;
                    // On OK, the XCMP mode command is sent through NiblerEncode. From here both
                    // paths share the same XCMP state.
                    case AccyUtils.Bluetooth.States.CMD_SET_NIBBLER_MODE_0:
                        if (message.Length > 0 && AccyUtils.ByteArrayToString(message, 0, AccyUtils.Bluetooth.OK.Length).Trim().Contains("OK"))
                        {
                            zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.NiblerEncode(AccyUtils.Bluetooth.AT_XCMP_0));
                            accyState = AccyUtils.Bluetooth.States.CMD_XCMP_MODE_SPECIFIC;
                        }
                        break;
                    // Runs one XCMP parsing step per incoming message; for the decoding radio type
                    // the message is decoded first.
                    case AccyUtils.Bluetooth.States.CMD_XCMP_MODE_SPECIFIC:
                        if (radioType == "Belize")
                        {
                            message = AccyUtils.Bluetooth.NiblerDecode(message);
                        }

                        // When the first OK.Length bytes contain OK, those bytes are stripped. If
                        // OK is k bytes and the message is k + 12 bytes, the last 12 bytes go to
                        // the parser. A message that is only OK returns without parsing.
                        if (message != null && AccyUtils.ByteArrayToString(message, 0, AccyUtils.Bluetooth.OK.Length).Contains("OK"))
                        {
                            if (message.Length > AccyUtils.Bluetooth.OK.Length)
                            {
                                byte[] msg = new byte[(message.Length - AccyUtils.Bluetooth.OK.Length)];
                                Buffer.BlockCopy(message, AccyUtils.Bluetooth.OK.Length, msg, 0, (message.Length - AccyUtils.Bluetooth.OK.Length));
                                message = msg;
                            }
                            else
                            {
                                return;
                            }
                        }

                        // Any frames the parser leaves in xnl_device.device.hw_tx_buffer are sent
                        // by the loop below.
                        xnl_component.xnl_xcmp_data_parser(message, (ushort)message.Length);
                        
                        // Holding the lock across both the sends and the Clear keeps any writer
                        // that locks the same buffer from adding a frame that Clear would drop
                        // unsent. Each queued frame goes out in order, raw or through NiblerEncode
                        // according to radioType.
                        lock (xnl_device.device.hw_tx_buffer)
                        {
                            foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                            {
                                byte[] newMsg = msg.ToArray();
                                if ("APX" == radioType)
                                {
                                    zaltaVex.SendBluetoothMessage(newMsg);
                                }
                                else
                                {
                                    zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.NiblerEncode(newMsg));
                                }
                            }
                            xnl_device.device.hw_tx_buffer.Clear();
                        }

                        // Authentication may take several messages. The state moves to IDLE only
                        // when the XCMP layer reports it complete, which is what connect is
                        // polling for.
                        if (xnl_device.device.is_xcmp_authentication_complete)
                        {
                            accyState = AccyUtils.Bluetooth.States.IDLE;
                        }
                        break;
                    // Steady state. After optional decoding, a reply is kept only if its hex text
                    // contains currentMessage, so unrelated traffic does not satisfy a waiting
                    // request.
                    case AccyUtils.Bluetooth.States.IDLE:
                        if (message.Length > 0)
                        {
                            if (radioType == "Belize")
                            {
                                message = AccyUtils.Bluetooth.NiblerDecode(message);
                            }

                            if (AccyUtils.ByteArrayToHexString(message).Contains(currentMessage))
                            {
                                deviceInfo = new byte[message.Length];
                                Buffer.BlockCopy(message, 0, deviceInfo, 0, message.Length);
                            }
                        }
                        break;
                    // An unknown state is logged and the message is dropped.
                    default:
                        Debug.WriteLine(string.Format("{0}: Invalid state!!!", MethodBase.GetCurrentMethod().Name));
                        break;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
#endregion Reader methods
        /// <summary>
        /// Runs after authentication. For each accessory or battery in the system map it asks for
        /// every item in VerInfoAccyDict, then asks the radio for the VerInfoRadioDict and
        /// RadioStatusRadioDict items. Each request clears deviceInfo, sends, flushes hw_tx_buffer
        /// and waits up to 100 × 10 ms = 1 s. Because this thread sleeps, the reply must come
        /// through ProcessBluetoothData on another thread. Results go to accessoryInfoList and
        /// radioInfoList, then DisplayInfo shows them.
        /// </summary>
        private void RequestInfoFromRadio()
        {
            try
            {
                byte[] data = null;

                // Both lists are rebuilt on each call, so a reconnect does not keep stale entries.
                accessoryInfoList.Clear();
                radioInfoList.Clear();

                // The high byte of logical_identifier is the device type, and only accessory and
                // battery types are queried. For example, an identifier of 0x0312 gives type 0x03.
                for (int i = 0; i < xnl_device.device.sysmap_info.Count; i++)
                {
                    //obtain accessory information
                    if (((xnl_device.device.sysmap_info[i].logical_identifier >> 8) == (int)SysMapDeviceTypes.DEVICE_TYPE_ACCESSORY) ||
                        ((xnl_device.device.sysmap_info[i].logical_identifier >> 8) == (int)SysMapDeviceTypes.DEVICE_TYPE_BATTERY))
                    {
                        // The entry whose address matches our own XNL address is skipped.
                        if (xnl_device.device.address == xnl_device.device.sysmap_info[i].xnl_address)
                        {
                            continue;
                        }

                        AccyUtils.AccessoryInfo accyInfo = new AccyUtils.AccessoryInfo();
                        accyInfo.xnl_address = xnl_device.device.sysmap_info[i].xnl_address;

                        foreach (KeyValuePair<byte, string> item in AccyUtils.Bluetooth.VerInfoAccyDict)
                        {
                            // Cleared before each send so the poll below sees only a reply to this
                            // request.
                            deviceInfo = null;

                            // The payload is 00 0F followed by the item key as one byte. For
                            // example, key 0x05 gives the hex text "000F05" and the bytes 00 0F
                            // 05.
                            data = AccyUtils.HexStringToByteArray("000F" + string.Format("{0:X2}", item.Key));
                            currentMessage = "800F";

                            // Addressed to this accessory; the frame is then sent by the flush
                            // below.
                            xnl_msg_data_msg.xnl_tx_data_msg_to_accy(((byte)MessageTypeXNL.CMD_INFO), data,
                                                        (ushort)data.Length, xnl_device.device.sysmap_info[i].xnl_address);

                            lock (xnl_device.device.hw_tx_buffer)
                            {
                                foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                                {
                                    byte[] newMsg = msg.ToArray();
                                    if ("APX" == radioType)
                                    {
                                        zaltaVex.SendBluetoothMessage(newMsg);
                                    }
                                    else
                                    {
                                        zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.NiblerEncode(newMsg));
                                    }
                                }
                                xnl_device.device.hw_tx_buffer.Clear();
                            }

                            data = null;
                            // Up to 100 polls of 10 ms, about 1 s. The reply is copied so that a
                            // later callback writing deviceInfo cannot change it while it is being
                            // decoded.
                            for (int j = 0; j < 100; j++)
                            {
                                if (deviceInfo != null)
                                {
                                    data = new byte[deviceInfo.Length];
                                    Buffer.BlockCopy(deviceInfo, 0, data, 0, deviceInfo.Length);
                                    break;
                                }

                                Thread.Sleep(10);
                            }

                            // The reply must contain "800F" in its hex form; otherwise the item is
                            // recorded as "N/A".
                            if (data != null && AccyUtils.ByteArrayToHexString(data).Contains(currentMessage))
                            {
                                //if we got a response and "Does Support"
                                if (data[14] == 0)
                                {
                                    // Byte 14 is the status and the text starts at byte 15, so a
                                    // 20-byte reply gives 5 bytes of text.
                                    byte[] temp = new byte[data.Length - 15];
                                    Buffer.BlockCopy(data, 15, temp, 0, temp.Length);

                                    string product = string.Empty;
                                    // The first ProductNamesDict key that prefixes the text
                                    // replaces it with its mapped name. The length check keeps the
                                    // comparison inside temp.
                                    foreach (KeyValuePair<string, string> prod in AccyUtils.Bluetooth.ProductNamesDict)
                                    {
                                        if (temp.Length >= prod.Key.Length && AccyUtils.ByteArrayToString(temp, 0, prod.Key.Length) == prod.Key)
                                        {
                                            product = prod.Value;
                                            break;
                                        }
                                    }
                                    if (product != string.Empty)
                                    {
                                        accyInfo.info.Add(item.Value, product);
                                    }
                                    else
                                    {
                                        // A 4-byte "SW Version" is shown as its first byte as a
                                        // character, followed by three two-digit decimals. For
                                        // example, the bytes 'R', 1, 2, 3 become "R01.02.03".
                                        if (item.Value == "SW Version" && temp.Length == 4)
                                        {
                                            accyInfo.info.Add(item.Value,
                                                    string.Format("{0}{1:D2}.{2:D2}.{3:D2}", AccyUtils.ByteArrayToString(temp, 0, 1), temp[1], temp[2], temp[3]));
                                        }
                                        else
                                        {
                                            accyInfo.info.Add(item.Value, AccyUtils.ByteArrayToString(temp, 0, temp.Length).Trim());
                                        }
                                    }
                                }
                                else
                                {
                                    // A nonzero status and a missing reply both give "N/A", so
                                    // every key in VerInfoAccyDict gets an entry for this
                                    // accessory.
                                    accyInfo.info.Add(item.Value, "N/A");
                                }
                            }
                            else
                            {
                                accyInfo.info.Add(item.Value, "N/A");
                            }
                        }

                        accessoryInfoList.Add(accyInfo);
                    }
                }

                // obtain radio info
                AccyUtils.RadioInfo radioInfo = new AccyUtils.RadioInfo();

                // Radio items go to the radio itself through xnl_tx_data_msg, which takes no
                // address.
                foreach (KeyValuePair<byte, string> item in AccyUtils.Bluetooth.VerInfoRadioDict)
                {
                    deviceInfo = null;

                    data = AccyUtils.HexStringToByteArray("000F" + string.Format("{0:X2}", item.Key));
                    // The expected prefix here is one byte longer than in the accessory case.
                    currentMessage = "800F00";

                    xnl_msg_data_msg.xnl_tx_data_msg(((byte)MessageTypeXNL.CMD_INFO), data, (ushort)data.Length);

                    lock (xnl_device.device.hw_tx_buffer)
                    {
                        foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                        {
                            byte[] newMsg = msg.ToArray();
                            if ("APX" == radioType)
                            {
                                zaltaVex.SendBluetoothMessage(newMsg);
                            }
                            else
                            {
                                zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.NiblerEncode(newMsg));
                            }
                        }
                        xnl_device.device.hw_tx_buffer.Clear();
                    }

                    data = null;
                    for (int j = 0; j < 100; j++)
                    {
                        if (deviceInfo != null)
                        {
                            data = new byte[deviceInfo.Length];
                            Buffer.BlockCopy(deviceInfo, 0, data, 0, deviceInfo.Length);
                            break;
                        }

                        Thread.Sleep(10);
                    }

                    // For radio version items, a reply with a nonzero status byte adds no entry
                    // for that key. Only a missing or unmatched reply adds "N/A".
                    if (data != null && AccyUtils.ByteArrayToHexString(data).Contains(currentMessage))
                    {
                        //if we got a response and "Does Support"
                        if (data[14] == 0)
                        {
                            byte[] temp = new byte[data.Length - 15];
                            Buffer.BlockCopy(data, 15, temp, 0, temp.Length);

                            radioInfo.info.Add(item.Value, AccyUtils.ByteArrayToString(temp, 0, temp.Length).Trim());
                        }
                    }
                    else
                    {
                        radioInfo.info.Add(item.Value, "N/A");
                    }
                }

                // Status items use 00 0E plus the key, and the expected reply text repeats the
                // key. For example, key 0x02 expects "800E0002".
                foreach (KeyValuePair<byte, string> item in AccyUtils.Bluetooth.RadioStatusRadioDict)
                {
                    deviceInfo = null;

                    data = AccyUtils.HexStringToByteArray("000E" + string.Format("{0:X2}", item.Key));
                    currentMessage = "800E00" + string.Format("{0:X2}", item.Key);

                    xnl_msg_data_msg.xnl_tx_data_msg(((byte)MessageTypeXNL.CMD_INFO), data, (ushort)data.Length);

                    lock (xnl_device.device.hw_tx_buffer)
                    {
                        foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                        {
                            byte[] newMsg = msg.ToArray();
                            if ("APX" == radioType)
                            {
                                zaltaVex.SendBluetoothMessage(newMsg);
                            }
                            else
                            {
                                zaltaVex.SendBluetoothMessage(AccyUtils.Bluetooth.NiblerEncode(newMsg));
                            }
                        }
                        xnl_device.device.hw_tx_buffer.Clear();
                    }

                    data = null;
                    for (int j = 0; j < 100; j++)
                    {
                        if (deviceInfo != null)
                        {
                            data = new byte[deviceInfo.Length];
                            Buffer.BlockCopy(deviceInfo, 0, data, 0, deviceInfo.Length);
                            break;
                        }

                        Thread.Sleep(10);
                    }

                    if (data != null && AccyUtils.ByteArrayToHexString(data).Contains(currentMessage))
                    {
                        //if we got a response and "Does Support"
                        if (data[14] == 0)
                        {
                            // For status items the text starts one byte later, at byte 16.
                            byte[] temp = new byte[data.Length - 16];
                            Buffer.BlockCopy(data, 16, temp, 0, temp.Length);

                            // Battery Capacity is shown as its first byte as a number, so 0x4B is
                            // shown as "75%".
                            if (item.Value == "Battery Capacity")
                            {
                                radioInfo.info.Add(item.Value, (temp[0].ToString() + "%"));
                            }
                            else
                            {
                                radioInfo.info.Add(item.Value, (AccyUtils.ByteArrayToString(temp, 0, temp.Length).Trim()));
                            }
                        }
                        else
                        {
                            radioInfo.info.Add(item.Value, "N/A");
                        }
                    }
                    else
                    {
                        radioInfo.info.Add(item.Value, "N/A");
                    }
                }
                // Exactly one RadioInfo is added per call.
                radioInfoList.Add(radioInfo);

                DisplayInfo();
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Appends headings and lines to displayInfoSpl. Nothing here clears the panel; the
        /// Bluetooth disconnect path does that. Only the first entry of each list is shown, as
        /// "key: value" with NUL characters removed and whitespace trimmed.
        /// </summary>
        private void DisplayInfo()
        {
            try
            {
                TextBlock tb;

                // Each section starts with an empty line as a spacer, then a blue 20-point
                // heading, then 13-point entries.
                if (accessoryInfoList.Count > 0)
                {
                    tb = new TextBlock();
                    tb.Text = "";
                    displayInfoSpl.Children.Add(tb);

                    tb = new TextBlock();
                    tb.TextAlignment = TextAlignment.Center;
                    tb.FontSize = 20;
                    tb.Foreground = Brushes.Blue;
                    tb.Text = "Accessory Information";
                    displayInfoSpl.Children.Add(tb);

                    foreach (KeyValuePair<string, string> info in accessoryInfoList[0].info)
                    {
                        tb = new TextBlock();
                        tb.TextAlignment = TextAlignment.Center;
                        tb.FontSize = 13;
                        tb.Text = info.Key + ": " + info.Value.Replace("\0", string.Empty).Trim();
                        displayInfoSpl.Children.Add(tb);
                    }
                }

                if (radioInfoList.Count > 0)
                {
                    tb = new TextBlock();
                    tb.Text = "";
                    displayInfoSpl.Children.Add(tb);

                    tb = new TextBlock();
                    tb.TextAlignment = TextAlignment.Center;
                    tb.Foreground = Brushes.Blue;
                    tb.FontSize = 20;
                    tb.Text = "Radio Information";
                    displayInfoSpl.Children.Add(tb);

                    foreach (KeyValuePair<string, string> info in radioInfoList[0].info)
                    {
                        tb = new TextBlock();
                        tb.TextAlignment = TextAlignment.Center;
                        tb.FontSize = 13;
                        tb.Text = info.Key + ": " + info.Value.Replace("\0", string.Empty).Trim();
                        displayInfoSpl.Children.Add(tb);
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// These helpers marshal onto the UI thread with Dispatcher.Invoke, which waits for the
        /// change, so any thread can call them. The connect and disconnect buttons are always set
        /// to opposite states.
        /// </summary>
        private void DisableConnectItems()
        {
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
            {
                connectBtn.IsEnabled = false;
                disconnectBtn.IsEnabled = true;
            }));
        }
        private void EnableConnectItems()
        {
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
            {
                connectBtn.IsEnabled = true;
                disconnectBtn.IsEnabled = false;
            }));
        }
        /// <summary>
        /// Enables every profile control at once; DisableConfigItems is its exact reverse.
        /// </summary>
        private void EnableConfigItems()
        {
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
            {
                audioProfileLbl.IsEnabled = true;
                audioProfileCbo.IsEnabled = true;
                setBtn.IsEnabled = true;
                getBtn.IsEnabled = true;
                customProfileLbl.IsEnabled = true;
                customFileNameEdr.IsEnabled = true;
                browseBtn.IsEnabled = true;
                uploadBtn.IsEnabled = true;
                eraseBtn.IsEnabled = true;
            }));
        }
        private void DisableConfigItems()
        {
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
            {
                audioProfileLbl.IsEnabled = false;
                audioProfileCbo.IsEnabled = false;
                setBtn.IsEnabled = false;
                getBtn.IsEnabled = false;
                customProfileLbl.IsEnabled = false;
                customFileNameEdr.IsEnabled = false;
                browseBtn.IsEnabled = false;
                uploadBtn.IsEnabled = false;
                eraseBtn.IsEnabled = false;
            }));
        }
#region Button Click functions
        /// <summary>
        /// USB path: opens the serial port and, for products configured for it, enters test mode.
        /// Bluetooth path: opens the link, runs the handshake until IDLE (up to 5 s), reads radio
        /// and accessory info and fills the accessory list. Both paths run inside Dispatcher.Invoke
        /// on the UI thread, so that thread stays busy during the waits.
        /// </summary>
        private void connectBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UpdateStatusBar("CONNECTING TO THE DEVICE ...", Brushes.Green);

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                    {
                        // This return exits only the lambda; the status bar is still cleared
                        // afterwards.
                        if (usbNode == null)
                        {
                            CustomMessageBox.Show("Selected device is not valid or no longer connected." + Environment.NewLine + 
                                "Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            return;
                        }

                        // Port settings come from AppConstants, with no parity and one stop bit.
                        bool status = AccyUtils.ConnectRS232(ref rs232Device, usbNode.PortName, AppConstants.BAUD_RATE,
                            AppConstants.DATA_BITS, Parity.None, StopBits.One);

                        if (status == true)
                        {
                            UpdateStatusBar("", null);

                            // Attached only after a successful open, and removed again by
                            // disconnect and Cleanup.
                            rs232Device.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                            // Products whose config entry has sendFactoryTest false stay
                            // connected, with the connect button still enabled and the profile
                            // controls off.
                            if (Main.configInfo[usbNode.Product.ProductID].sendFactoryTest)
                            {
                                deviceInfo = null;
                                // Cleared so that no reply from an earlier session is taken as
                                // current.
                                AccyUtils.EnterAtmelTestMode(rs232Device);

                                DisableConnectItems();

                                EnableConfigItems();
                            }
                        }
                        else
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, 
                                "Unable to connect to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                    }));
                }
                else
                {
                    this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                    {
                        // ProcessBluetoothData is registered as the receive callback. The polling
                        // below can only see progress if this callback runs on a thread other than
                        // the one that sleeps here.
                        zaltaVex.BluetoothConnect(btNode.BtAddress, new Action<byte[]>(ProcessBluetoothData));
                        
                        UpdateStatusBar("", null);

                        // The link counts as up only if Client exists and reports Connected.
                        if (zaltaVex.Client != null && zaltaVex.Client.Connected)
                        {
                            DisableConnectItems();

                            UpdateStatusBar("COMMUNICATING WITH THE RADIO ...", Brushes.Green);

                            // XNL state is reset before each handshake.
                            xnl_component.xnl_init_component();

                            accyState = AccyUtils.Bluetooth.States.CMD_SET_HF;
                            // For the initial radioType the handshake starts at once with a null
                            // message. Other types wait for the first incoming message to trigger
                            // the CMD_SET_HF step.
                            if ("APX" == radioType)
                            {
                                ProcessBluetoothData(null);
                            }

                            // Up to 50 polls of 100 ms, about 5 s, for the state machine to reach
                            // IDLE.
                            for (int i = 0; i < 50; i++)
                            {
                                if (accyState == AccyUtils.Bluetooth.States.IDLE)
                                {
                                    break;
                                }

                                Thread.Sleep(100);
                            }

                            if (accyState != AccyUtils.Bluetooth.States.IDLE)
                            {
                                CustomMessageBox.Show(Main.MainHandler.WPFHandler, 
                                    "Unable to authenticate with the radio.  Please reset and try again.",
                                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                            }
                            else
                            {
                                UpdateStatusBar("REQUESTING INFORMATION FROM THE RADIO ...", Brushes.Green);

                                // Runs only once the state is IDLE, which is also when
                                // ProcessBluetoothData starts storing replies in deviceInfo.
                                RequestInfoFromRadio();

                                // Each accessory is listed by its "Product" value, so every entry
                                // needs that key from VerInfoAccyDict. With no accessories, a
                                // placeholder is listed instead.
                                selectAccyCbo.Items.Clear();
                                if (accessoryInfoList.Count > 0)
                                {
                                    foreach (AccyUtils.AccessoryInfo info in accessoryInfoList)
                                    {
                                        selectAccyCbo.Items.Add(info.info["Product"]);
                                    }
                                }
                                else
                                {
                                    selectAccyCbo.Items.Add("No Accessories Attached");
                                }

                                selectAccyCbo.SelectedIndex = 0;
                                selectAccyCbo.Visibility = Visibility.Visible;

                                // The profile controls are enabled only when a real product is
                                // selected, not the placeholder or "N/A".
                                if ((selectAccyCbo.SelectedItem.ToString() != "No Accessories Attached")
                                    && (selectAccyCbo.SelectedItem.ToString() != "N/A"))
                                {
                                    EnableConfigItems();
                                }
                            }
                        }
                        else
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to connect to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                    }));
                }

                // Clears the status bar on every path out of the try block.
                UpdateStatusBar("", null);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Closes whichever link is active, resets access, and hides or disables the accessory and
        /// profile controls. Other handlers raise this button's Click event to tear everything down
        /// after a failure.
        /// </summary>
        private void disconnectBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if (rs232Device != null && rs232Device.isDeviceConnected())
                    {
                        rs232Device.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);

                        AccyUtils.DisconnectRS232(ref rs232Device);
                    }
                }
                else
                {
                    // Only the Bluetooth path clears the info panel filled by DisplayInfo.
                    zaltaVex.BTConnectionCleanup();
                    displayInfoSpl.Children.Clear();
                }

                // Cleared for both connection types.
                rs232Device = null;
                accessGranted = false;

                selectAccyCbo.Visibility = Visibility.Hidden;

                DisableConfigItems();

                EnableConnectItems();

                UpdateStatusBar("", null);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Maps the chosen product name back to its accessory and stores its address for later
        /// requests. "N/A" disables the profile controls, and the placeholder matches no entry and
        /// changes nothing. If two accessories share a product name, the first one in the list
        /// wins.
        /// </summary>
        private void selectAccyCbo_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // After Items.Clear the count is zero, so the SelectedItem access below is
                // skipped.
                if (selectAccyCbo.Items.Count > 0)
                {
                    if (selectAccyCbo.SelectedItem.ToString() == "N/A")
                    {
                        DisableConfigItems();
                        return;
                    }

                    foreach (AccyUtils.AccessoryInfo info in accessoryInfoList)
                    {
                        if (info.info["Product"] == selectAccyCbo.SelectedItem.ToString())
                        {
                            EnableConfigItems();

                            xnlAddress = info.xnl_address;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Sends the selected profile index. The steps are: check the link, gain access if needed,
        /// build the request, send it, poll up to 200 × 10 ms = 2 s, then judge the reply. Serial
        /// replies are the 13-byte frames rebuilt by ProcessUSBData. Bluetooth replies are 31
        /// bytes, with the same fields 18 bytes further in (byte 2 becomes 20, byte 8 becomes 26).
        /// </summary>
        private void setBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UpdateStatusBar("", null);

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if (rs232Device == null)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }
                else
                {
                    if (zaltaVex.Client == null || !zaltaVex.Client.Connected)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }

                if (!accessGranted)
                {
                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        deviceInfo = null;
                        // ProcessUSBData stores only replies of the access and audio-profile
                        // groups, so any such reply ends this wait and counts as access.
                        AccyUtils.EnableAccessUSB(rs232Device, AccyUtils.TestCommands.Access_Types.PUBLIC, "Public");
                        // Up to 200 polls of 10 ms, about 2 s.
                        for (int i = 0; i < 200; i++)
                        {
                            if (deviceInfo != null) { break; }
                            Thread.Sleep(10);
                        }

                        if (deviceInfo == null)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            // Raising Click on the disconnect button runs its handler, which
                            // closes the link and resets the controls.
                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                    else
                    {
                        // On Bluetooth, EnableAccess records success in accessGranted, which is
                        // checked next.
                        EnableAccess(xnlAddress);

                        if (!accessGranted)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                }

                // The payload is the audio setting id, then 1, then the combo index. getBtn_Click
                // sends the same first byte followed by 0 and no third byte.
                byte[] data = new byte[3];

                AccyUtils.writeByte(data, 0, (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS);
                AccyUtils.writeByte(data, 1, 1);
                AccyUtils.writeByte(data, 2, (byte)audioProfileCbo.SelectedIndex);

                // ConstructACMPRequest needs 9 bytes beyond the payload, so 3 payload bytes give a
                // 12-byte command.
                byte[] command = new byte[(data.Length + 9)];
                AccyUtils.ConstructACMPRequest(command, 0, 0, 0, data);

                // Cleared just before sending, so only a reply to this request ends the poll.
                deviceInfo = null;
                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    rs232Device.writeData(command);
                }
                else
                {
                    // Bluetooth wraps the command in a 6-byte header: 0xB41D, 2, 0 and the command
                    // length, followed by the command. A 12-byte command gives an 18-byte message.
                    byte[] acmp_msg = new byte[(command.Length + 6)];

                    AccyUtils.writeUInt16(acmp_msg, 0, 0xB41D);
                    AccyUtils.writeByte(acmp_msg, 2, 2);
                    AccyUtils.writeByte(acmp_msg, 3, 0);
                    AccyUtils.writeUInt16(acmp_msg, 4, (ushort)(command.Length));
                    AccyUtils.copyByteArr(acmp_msg, 6, command, 0, command.Length);

                    // The IDLE state keeps only replies whose hex text contains this prefix.
                    currentMessage = "B41D";

                    xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA, 
                        acmp_msg, 
                        (ushort)acmp_msg.Length, 
                        xnlAddress);

                    // The same flush as elsewhere: send every queued frame in order under the
                    // lock, then clear the buffer.
                    lock (xnl_device.device.hw_tx_buffer)
                    {
                        foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                        {
                            zaltaVex.SendBluetoothMessage(msg.ToArray());
                        }
                        xnl_device.device.hw_tx_buffer.Clear();
                    }
                }

                for (int i = 0; i < 200; i++)
                {
                    if (deviceInfo != null) { break; }
                    Thread.Sleep(10);
                }

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    // An access-group reply with the audio setting id at byte 8 means success. An
                    // audio-profile-group reply with the same byte gets the custom-profile
                    // message. Anything else, or any other length, is reported as a communication
                    // failure.
                    if ((deviceInfo != null) && (deviceInfo.Length == 13))
                    {
                        if ((deviceInfo[2] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[8] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The audio profile is set successfully.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
                        }
                        else if ((deviceInfo[2] == (byte)AccyUtils.TestCommands.Commands.GET_AUDIO_PROFILE) && (deviceInfo[8] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The audio profile can not be set because the custom audio profile is being used.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                        else
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Unable to communicate with the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                    }
                    else
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Unable to communicate with the device.  Please reset and try again.",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                    }
                }
                else
                {
                    // The same decision on the 31-byte Bluetooth reply, reading bytes 20 and 26.
                    if ((deviceInfo != null) && (deviceInfo.Length == 31))
                    {
                        if ((deviceInfo[20] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[26] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The audio profile is set successfully.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
                        }
                        else if ((deviceInfo[20] == (byte)AccyUtils.TestCommands.Commands.GET_AUDIO_PROFILE) && (deviceInfo[26] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The audio profile can not be set because the custom audio profile is being used.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                        else
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Unable to communicate with the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                    }
                    else
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Unable to communicate with the device.  Please reset and try again.",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                // A lost link is recognised only by this text in the exception message and
                // triggers a disconnect. Other errors just show the error code.
                if (ex.Message.Contains("established connection was aborted"))
                {
                    CustomMessageBox.Show("Bluetooth connection lost.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                    disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                }
                else
                {
                    CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                }
            }
        }
        /// <summary>
        /// Reads the active profile, using the same link, access and send steps as setBtn_Click.
        /// The profile byte is reply byte 10 on serial (13-byte frame) and byte 28 on Bluetooth (31
        /// bytes). 0xFF means custom, and 0 to 6 index into audioProfileCbo.
        /// </summary>
        private void getBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UpdateStatusBar("", null);

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if (rs232Device == null)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }
                else
                {
                    if (zaltaVex.Client == null || !zaltaVex.Client.Connected)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }

                if (!accessGranted)
                {
                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        deviceInfo = null;
                        AccyUtils.EnableAccessUSB(rs232Device, AccyUtils.TestCommands.Access_Types.PUBLIC, "Public");
                        for (int i = 0; i < 200; i++)
                        {
                            if (deviceInfo != null) { break; }
                            Thread.Sleep(10);
                        }
                        if (deviceInfo == null)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                    else
                    {
                        EnableAccess(xnlAddress);

                        if (!accessGranted)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                }

                byte[] data = new byte[2];

                AccyUtils.writeByte(data, 0, (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS);
                // The second byte is 0 here, against 1 in setBtn_Click, and there is no value
                // byte, so the command is 11 bytes.
                AccyUtils.writeByte(data, 1, 0);

                byte[] command = new byte[(data.Length + 9)];
                AccyUtils.ConstructACMPRequest(command, 0, 0, 0, data);

                deviceInfo = null;

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    rs232Device.writeData(command);
                }
                else
                {
                    byte[] acmp_msg = new byte[(command.Length + 6)];

                    AccyUtils.writeUInt16(acmp_msg, 0, 0xB41D);
                    AccyUtils.writeByte(acmp_msg, 2, 2);
                    AccyUtils.writeByte(acmp_msg, 3, 0);
                    AccyUtils.writeUInt16(acmp_msg, 4, (ushort)(command.Length));
                    AccyUtils.copyByteArr(acmp_msg, 6, command, 0, command.Length);

                    currentMessage = "B41D";
                    xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA,
                        acmp_msg,
                        (ushort)acmp_msg.Length,
                        xnlAddress);

                    lock (xnl_device.device.hw_tx_buffer)
                    {
                        foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                        {
                            zaltaVex.SendBluetoothMessage(msg.ToArray());
                        }
                        xnl_device.device.hw_tx_buffer.Clear();
                    }
                }

                for (int i = 0; i < 200; i++)
                {
                    if (deviceInfo != null) { break; }
                    Thread.Sleep(10);
                }

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if ((deviceInfo != null) && (deviceInfo.Length == 13) &&
                        (deviceInfo[2] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[8] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS))
                    {
                        // Byte 10 is the third payload byte of the rebuilt frame (8 + 2).
                        if (deviceInfo[10] == 0xFF)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Audio Profile is Custom.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
                        }
                        else if ((deviceInfo[10] >= 0) && (deviceInfo[10] <= 6))
                        {
                            // The item text is split on ':', '{' and '}' and the second piece is
                            // used, so an item whose ToString is "Item: Loud" yields "Loud". This
                            // needs at least seven items, each with a separator.
                            string[] s = audioProfileCbo.Items[deviceInfo[10]].ToString().Split(":{}".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The current audio profile is: " + Environment.NewLine + s[1].Trim() + ".",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
                        }
                    }
                    else
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Unable to communicate with the device.  Please reset and try again.",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }
                else
                {
                    if ((deviceInfo != null) && (deviceInfo.Length == 31) &&
                        (deviceInfo[20] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[26] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS))
                    {
                        // Byte 28 is serial byte 10 shifted by the 18-byte Bluetooth offset.
                        if (deviceInfo[28] == 0xFF)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The current audio profile is Custom.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
                        }
                        else if ((deviceInfo[28] >= 0) && (deviceInfo[28] <= 6))
                        {
                            string[] s = audioProfileCbo.Items[deviceInfo[28]].ToString().Split(":{}".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The current audio profile is: " + Environment.NewLine + s[1].Trim() + ".",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);
                        }
                        else
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Invalid audio profile!!!",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                        }
                    }
                    else
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Unable to communicate with the device.  Please reset and try again.",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                if (ex.Message.Contains("established connection was aborted"))
                {
                    CustomMessageBox.Show("Bluetooth connection lost.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                    disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                }
                else
                {
                    CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                }
            }
        }
        /// <summary>
        /// Picks a profile file. The path goes through AudioProfileName so PropertyChanged fires,
        /// and SaveLastDirectory stores its folder.
        /// </summary>
        private void browseBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                OpenFileDialog dlg = new OpenFileDialog();
                // The dialog starts in the process's current directory.
                dlg.InitialDirectory = Environment.CurrentDirectory;
                dlg.Filter = "bin files (*.bin)|*.bin|All files (*.*)|*.*";
                dlg.RestoreDirectory = false;

                // ShowDialog returns a nullable bool; only true means a file was chosen.
                Nullable<bool> result = dlg.ShowDialog();

                if (result == true)
                {
                    AudioProfileName = dlg.FileName;

                    AccyUtils.SaveLastDirectory(dlg.FileName);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Writes a profile file to device memory in blocks of up to 128 bytes, with file byte k
        /// going to address 0xF600 + k. First four 0xFF bytes are written at 0xF608, then file
        /// bytes 128 onward from 0xF680, then file bytes 8 to 127 back at 0xF608. File bytes 0 to 7
        /// are never sent. If any block fails, the 0xF608 area is left holding the 0xFF bytes
        /// instead of the new header.
        /// </summary>
        private void uploadBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UpdateStatusBar("", null);

                // Checked before the link, so a missing file is reported without touching the
                // device.
                if (!File.Exists(audioProfileName))
                {
                    CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                        "The file is either not specified or not found!!!",
                        "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                    return;
                }

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if (rs232Device == null)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }
                else
                {
                    if (zaltaVex.Client == null || !zaltaVex.Client.Connected)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }

                if (!accessGranted)
                {
                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        deviceInfo = null;
                        AccyUtils.EnableAccessUSB(rs232Device, AccyUtils.TestCommands.Access_Types.PUBLIC, "Public");
                        for (int i = 0; i < 200; i++)
                        {
                            if (deviceInfo != null) { break; }
                            Thread.Sleep(10);
                        }
                        if (deviceInfo == null)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                    else
                    {
                        EnableAccess(xnlAddress);

                        if (!accessGranted)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                }

                // Opened for reading only.
                FileStream fs = new FileStream(audioProfileName, FileMode.Open, FileAccess.Read);
                ushort bytesRead = 0;
                ushort percent = 0;
                byte[] firstData = new byte[128];
                byte[] data = new byte[128];
                // The file length is cast to 16 bits and used only for the progress percentage.
                ushort length = (ushort)fs.Length;

                // Read first 128 bytes
                if ((bytesRead = (ushort)fs.Read(firstData, 0, firstData.Length)) == 0)
                {
                    CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                        "Error reading custom audio profile!!!",
                        "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                    return;
                }

                // Construct custom data as erased and write to memory
                byte[] dataArr = Enumerable.Repeat((byte)0xFF, 4).ToArray();
                // Block layout: setting id, 16-bit address, 16-bit length, then the data. Four
                // data bytes give a 9-byte block.
                byte[] accyData = new byte[dataArr.Length + 5];
                AccyUtils.writeByte(accyData, 0, (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM);
                AccyUtils.writeUInt16(accyData, 1, 0xF608);
                AccyUtils.writeUInt16(accyData, 3, (ushort)dataArr.Length);
                AccyUtils.copyByteArr(accyData, 5, dataArr, 0, dataArr.Length);

                byte[] command = new byte[(accyData.Length + 9)];
                // Memory writes pass 3 as the second argument of ConstructACMPRequest, where set
                // and get pass 0.
                AccyUtils.ConstructACMPRequest(command, 3, 0, 0, accyData);

                deviceInfo = null;

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    rs232Device.writeData(command);
                }
                else
                {
                    byte[] acmp_msg = new byte[(command.Length + 6)];

                    AccyUtils.writeUInt16(acmp_msg, 0, 0xB41D);
                    AccyUtils.writeByte(acmp_msg, 2, 2);
                    AccyUtils.writeByte(acmp_msg, 3, 0);
                    AccyUtils.writeUInt16(acmp_msg, 4, (ushort)(command.Length));
                    AccyUtils.copyByteArr(acmp_msg, 6, command, 0, command.Length);

                    currentMessage = "B41D";

                    xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA,
                        acmp_msg,
                        (ushort)acmp_msg.Length,
                        xnlAddress);

                    lock (xnl_device.device.hw_tx_buffer)
                    {
                        foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                        {
                            zaltaVex.SendBluetoothMessage(msg.ToArray());
                        }
                        xnl_device.device.hw_tx_buffer.Clear();
                    }
                }

                for (int i = 0; i < 200; i++)
                {
                    if (deviceInfo != null) { break; }
                    Thread.Sleep(10);
                }

                // Serial success is a 15-byte frame (10 + 5 payload bytes) from the access group,
                // with the custom setting id at byte 8. Bluetooth success is a 33-byte reply
                // checked at bytes 20 and 26.
                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if (!((deviceInfo != null) && (deviceInfo.Length == 15) &&
                    (deviceInfo[2] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[8] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error uploading custom audio profile!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        UpdateStatusBar("", null);
                        return;
                    }
                }
                else
                {
                    if (!((deviceInfo != null) && (deviceInfo.Length == 33) &&
                        (deviceInfo[20] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[26] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error uploading custom audio profile!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }

                UpdateStatusBar("UPLOADING CUSTOM AUDIO PROFILE ... 0%", Brushes.Green);

                // The body starts 128 bytes past 0xF600, matching the 128 bytes already held in
                // firstData.
                ushort offset = 0xF680;
                // Each read takes up to 128 bytes. A short last read sends a shorter block, and
                // offset advances by the bytes actually read.
                while ((bytesRead = (ushort)fs.Read(data, 0, data.Length)) != 0)
                {
                    dataArr = new byte[bytesRead + 5];
                    AccyUtils.writeByte(dataArr, 0, (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM);
                    AccyUtils.writeUInt16(dataArr, 1, offset);
                    AccyUtils.writeUInt16(dataArr, 3, bytesRead);
                    AccyUtils.copyByteArr(dataArr, 5, data, 0, (int)bytesRead);

                    command = new byte[(dataArr.Length + 9)];
                    AccyUtils.ConstructACMPRequest(command, 3, 0, 0, dataArr);

                    deviceInfo = null;
                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        rs232Device.writeData(command);
                    }
                    else
                    {
                        byte[] acmp_msg = new byte[(command.Length + 6)];

                        AccyUtils.writeUInt16(acmp_msg, 0, 0xB41D);
                        AccyUtils.writeByte(acmp_msg, 2, 2);
                        AccyUtils.writeByte(acmp_msg, 3, 0);
                        AccyUtils.writeUInt16(acmp_msg, 4, (ushort)(command.Length));
                        AccyUtils.copyByteArr(acmp_msg, 6, command, 0, command.Length);

                        currentMessage = "B41D";

                        xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA,
                            acmp_msg,
                            (ushort)acmp_msg.Length,
                            xnlAddress);
                        lock (xnl_device.device.hw_tx_buffer)
                        {
                            foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                            {
                                zaltaVex.SendBluetoothMessage(msg.ToArray());
                            }
                            xnl_device.device.hw_tx_buffer.Clear();
                        }
                    }

                    // Advanced before the reply check, so offset always points just past the block
                    // just sent.
                    offset += bytesRead;

                    for (int i = 0; i < 200; i++)
                    {
                        if (deviceInfo != null) { break; }
                        Thread.Sleep(10);
                    }

                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        if (!((deviceInfo != null) && (deviceInfo.Length == 15) &&
                       (deviceInfo[2] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[8] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error uploading custom audio profile!!!",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            fs.Close();
                            UpdateStatusBar("", null);
                            return;
                        }
                    }
                    else
                    {
                        if (!((deviceInfo != null) && (deviceInfo.Length == 33) &&
                            (deviceInfo[20] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[26] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error uploading custom audio profile!!!",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            fs.Close();
                            UpdateStatusBar("", null);
                            return;
                        }
                    }

                    // Progress counts body bytes sent against the whole file. After the first
                    // 128-byte body block, offset is 0xF700, so 0xF700 − 128 − 0xF600 = 128, and a
                    // 1024-byte file shows 12%. The header bytes are sent last, so 100% is set
                    // explicitly afterwards.
                    percent = (ushort)(((double)(offset - 128 - 0xF600) / (double)length) * 100);
                    UpdateStatusBar("UPLOADING CUSTOM AUDIO PROFILE ... " + percent.ToString() + "%", Brushes.Green);
                }

                // The header block below is sent after the file is closed.
                fs.Close();
                
                // Always 120 bytes (firstData bytes 8 to 127) written at 0xF608, whatever the
                // first read returned; positions the read did not fill keep the zeros they were
                // allocated with. 120 + 5 gives a 125-byte block.
                dataArr = new byte[firstData.Length - 8 + 5];
                AccyUtils.writeByte(dataArr, 0, (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM);
                AccyUtils.writeUInt16(dataArr, 1, 0xF608);
                AccyUtils.writeUInt16(dataArr, 3, (ushort)(firstData.Length - 8));
                AccyUtils.copyByteArr(dataArr, 5, firstData, 8, firstData.Length - 8);

                command = new byte[(dataArr.Length + 9)];
                AccyUtils.ConstructACMPRequest(command, 3, 0, 0, dataArr);

                deviceInfo = null;
                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    rs232Device.writeData(command);
                }
                else
                {
                    byte[] acmp_msg = new byte[(command.Length + 6)];

                    AccyUtils.writeUInt16(acmp_msg, 0, 0xB41D);
                    AccyUtils.writeByte(acmp_msg, 2, 2);
                    AccyUtils.writeByte(acmp_msg, 3, 0);
                    AccyUtils.writeUInt16(acmp_msg, 4, (ushort)(command.Length));
                    AccyUtils.copyByteArr(acmp_msg, 6, command, 0, command.Length);

                    currentMessage = "B41D";

                    xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA,
                        acmp_msg,
                        (ushort)acmp_msg.Length,
                        xnlAddress);

                    lock (xnl_device.device.hw_tx_buffer)
                    {
                        foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                        {
                            zaltaVex.SendBluetoothMessage(msg.ToArray());
                        }
                        xnl_device.device.hw_tx_buffer.Clear();
                    }
                }

                for (int i = 0; i < 200; i++)
                {
                    if (deviceInfo != null) { break; }
                    Thread.Sleep(10);
                }

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if (!((deviceInfo != null) && (deviceInfo.Length == 15) &&
                    (deviceInfo[2] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[8] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error uploading custom audio profile!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        UpdateStatusBar("", null);
                        return;
                    }
                }
                else
                {
                    if (!((deviceInfo != null) && (deviceInfo.Length == 33) &&
                    (deviceInfo[20] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && (deviceInfo[26] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error uploading custom audio profile!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        UpdateStatusBar("", null);
                        return;
                    }
                }

                UpdateStatusBar("UPLOADING CUSTOM AUDIO PROFILE ... 100%", Brushes.Green);

                CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Custom audio profile has been uploaded successfully.",
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);

                UpdateStatusBar("", null);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                if (ex.Message.Contains("established connection was aborted"))
                {
                    CustomMessageBox.Show("Bluetooth connection lost.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                    
                    disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                }
                else
                {
                    CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                }
            }
            finally
            {
                // Access is dropped after every upload, successful or not, so the next action asks
                // for it again.
                accessGranted = false;
            }
        }
        /// <summary>
        /// Writes 20 blocks of 128 bytes of 0xFF starting at 0xF600, each confirmed like an upload
        /// block. A failed block stops the erase with an error, and the blocks already written stay
        /// erased.
        /// </summary>
        private void eraseBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                UpdateStatusBar("", null);

                if (connectionType == AccyUtils.ConnectionType.USB)
                {
                    if (rs232Device == null)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }
                else
                {
                    if (zaltaVex.Client == null || !zaltaVex.Client.Connected)
                    {
                        CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                            "Device is not connected!!!",
                            "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                        return;
                    }
                }

                if (!accessGranted)
                {
                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        deviceInfo = null;
                        AccyUtils.EnableAccessUSB(rs232Device, AccyUtils.TestCommands.Access_Types.PUBLIC, "Public");
                        for (int i = 0; i < 200; i++)
                        {
                            if (deviceInfo != null) { break; }
                            Thread.Sleep(10);
                        }
                        if (deviceInfo == null)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                    else
                    {
                        EnableAccess(xnlAddress);

                        if (!accessGranted)
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler,
                                "Unable to gain access to the device.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                            return;
                        }
                    }
                }

                // One block's worth of fill: 128 bytes of 0xFF.
                byte[] data = Enumerable.Repeat((byte)255, 128).ToArray();
                // 20 × 128 = 2560 bytes, and 0xF600 + 2560 = 0x10000. 2560 is also the divisor for
                // the progress percentage.
                ushort offset = 0xF600;
                ushort percent = 0;
                byte[] dataArr = null;
                for (int i = 0; i < 20; i++)
                {
                    dataArr = new byte[data.Length + 5];
                    AccyUtils.writeByte(dataArr, 0, (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM);
                    AccyUtils.writeUInt16(dataArr, 1, offset);
                    AccyUtils.writeUInt16(dataArr, 3, (ushort)data.Length);
                    AccyUtils.copyByteArr(dataArr, 5, data, 0, data.Length);

                    byte[] command = new byte[(dataArr.Length + 9)];
                    AccyUtils.ConstructACMPRequest(command, 3, 0, 0, dataArr);

                    deviceInfo = null;
                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        rs232Device.writeData(command);
                    }
                    else
                    {
                        byte[] acmp_msg = new byte[(command.Length + 6)];

                        AccyUtils.writeUInt16(acmp_msg, 0, 0xB41D);
                        AccyUtils.writeByte(acmp_msg, 2, 2);
                        AccyUtils.writeByte(acmp_msg, 3, 0);
                        AccyUtils.writeUInt16(acmp_msg, 4, (ushort)(command.Length));
                        AccyUtils.copyByteArr(acmp_msg, 6, command, 0, command.Length);

                        currentMessage = "B41D";

                        xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA,
                            acmp_msg,
                            (ushort)acmp_msg.Length,
                            xnlAddress);

                        lock (xnl_device.device.hw_tx_buffer)
                        {
                            foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                            {
                                zaltaVex.SendBluetoothMessage(msg.ToArray());
                            }
                            xnl_device.device.hw_tx_buffer.Clear();
                        }
                    }

                    offset += 128;

                    for (int j = 0; j < 200; j++)
                    {
                        if (deviceInfo != null) { break; }
                        Thread.Sleep(10);
                    }

                    if (connectionType == AccyUtils.ConnectionType.USB)
                    {
                        if (!((deviceInfo != null) && (deviceInfo.Length == 15) && (deviceInfo[2] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && 
                            (deviceInfo[8] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error erasing custom audio profile!!!",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            UpdateStatusBar("", null);
                            return;
                        }
                    }
                    else
                    {
                        if (!((deviceInfo != null) && (deviceInfo.Length == 33) && (deviceInfo[20] == (byte)AccyUtils.TestCommands.Commands.ENABLE_ACCESS_COMMAND) && 
                        (deviceInfo[26] == (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM)))
                        {
                            CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error erasing custom audio profile!!!",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                            UpdateStatusBar("", null);
                            return;
                        }
                    }

                    // Percentage of the 2560 bytes covered so far. For example, after 5 blocks
                    // offset − 0xF600 is 640, giving 25%.
                    percent = (ushort)((double)((offset - 0xF600) / 2560d) * 100);
                    UpdateStatusBar("ERASING CUSTOM AUDIO PROFILE... " + percent.ToString() + "%", Brushes.Green);
                }

                UpdateStatusBar("ERASING CUSTOM AUDIO PROFILE ... 100%", Brushes.Green);

                CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Custom audio profile has been erased successfully.",
                    "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information);

                UpdateStatusBar("", null);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                if (ex.Message.Contains("established connection was aborted"))
                {
                    CustomMessageBox.Show("Bluetooth connection lost.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                    disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                }
                else
                {
                    CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                }
            }
            finally
            {
                // Access is dropped after every erase, as after an upload.
                accessGranted = false;
            }
        }
#endregion Button Click functions

        /// <summary>
        /// Bluetooth-only access request to the accessory at xnl_address. It sets accessGranted
        /// true when a reply containing "B41D" arrives within 20 × 100 ms = 2 s and its byte 20 is
        /// zero. Otherwise accessGranted keeps its previous value.
        /// </summary>
        private void EnableAccess(ushort xnl_address)
        {
            try
            {
                // The payload is 0x81, 3, the password length, then the password bytes. "Public"
                // gives 3 + 6 = 9 bytes, an 18-byte command and a 24-byte framed message.
                string password = "Public";
                byte[] data = new byte[3 + password.Length];

                AccyUtils.writeByte(data, 0, 0x81);
                AccyUtils.writeByte(data, 1, 3);
                AccyUtils.writeByte(data, 2, (byte)password.Length);
                AccyUtils.copyByteArr(data, 3, AccyUtils.StrToByteArray(password), 0, password.Length);

                byte[] command = new byte[(data.Length + 9)];
                AccyUtils.ConstructACMPRequest(command, 3, 0, 0, data);

                byte[] acmp_msg = new byte[(command.Length + 6)];

                AccyUtils.writeUInt16(acmp_msg, 0, 0xB41D);
                AccyUtils.writeByte(acmp_msg, 2, 2);
                AccyUtils.writeByte(acmp_msg, 3, 0);
                AccyUtils.writeUInt16(acmp_msg, 4, (ushort)(command.Length));
                AccyUtils.copyByteArr(acmp_msg, 6, command, 0, command.Length);

                deviceInfo = null;
                currentMessage = "B41D";
                xnl_msg_data_msg.xnl_tx_data_msg_to_accy((byte)MessageTypeXNL.CMD_DATA, 
                    acmp_msg, 
                    (ushort)acmp_msg.Length, 
                    xnl_address);

                lock (xnl_device.device.hw_tx_buffer)
                {
                    foreach (Queue<byte> msg in xnl_device.device.hw_tx_buffer)
                    {
                        zaltaVex.SendBluetoothMessage(msg.ToArray());
                    }
                    xnl_device.device.hw_tx_buffer.Clear();
                }

                data = null;
                // Polls every 100 ms here instead of every 10 ms, for the same 2 s overall as the
                // 200-poll loops.
                for (int i = 0; i < 20; i++)
                {
                    if (deviceInfo != null) 
                    {
                        data = new byte[deviceInfo.Length];
                        Buffer.BlockCopy(deviceInfo, 0, data, 0, deviceInfo.Length);
                        break;
                    }
                    Thread.Sleep(100);
                }

                // Byte 20 is the same position the handlers compare with a command group on
                // Bluetooth; here a zero there is taken as access granted.
                if (data != null && AccyUtils.ByteArrayToHexString(data).Contains(currentMessage))
                {
                    //if we got a response and "Does Support"
                    if (data[20] == 0)
                    {
                        accessGranted = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine +
                    "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                // On a lost link this also raises the disconnect click; callers then see
                // accessGranted still false and return.
                if (ex.Message.Contains("established connection was aborted"))
                {
                    CustomMessageBox.Show("Bluetooth connection lost.  Please reset and try again.",
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);

                    disconnectBtn.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                }
                else
                {
                    CustomMessageBox.Show("Error " + PROCEDURE_ERR_CODE.ToString() + ": " + ex.Message,
                                "APS", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                }
            }
        }
        /// <summary>
        /// Runs on the UI thread through Dispatcher.Invoke, so any thread can call it. A null brush
        /// keeps the current colour and changes only the text.
        /// </summary>
        private void UpdateStatusBar(string text, SolidColorBrush color)
        {
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
            {
                if (color != null)
                {
                    sbControl.Foreground = color;
                }

                sbControl.Text = text;
            }));
        }
        #endregion Methods

    }
}
