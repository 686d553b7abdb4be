using System;
using System.IO;
using System.IO.Ports;
using System.Xml;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Security.Cryptography;
using accyUtils;
using static accyUtils.AccyUtils;
using rs232;
using accycp;
using apsUtils;
using System.Windows.Input;
using System.Text;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using System.Text.RegularExpressions;
using System.Linq;
using System.Threading;
using System.Security.Principal;
using System.Globalization;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// Interaction logic for Main.xaml
    /// </summary>
    public partial class Main : Window
    {
        /// <summary>
        /// Acts only when the tree's selected item is a DeviceNode; a GroupNode selection or no
        /// selection does nothing. Any exception is written to debug output and then shown in a
        /// message box through Dispatcher.Invoke, which runs the box synchronously when the handler
        /// is already on the UI thread.
        /// </summary>
        private void menRetrieveLog_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                DeviceNode comNode = null;
                comNode = mainTrv.SelectedItem as DeviceNode;
                if (comNode != null)
                {
                    retrieveLogMain(comNode);
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        private void menIdentify_Click(object sender, RoutedEventArgs e)
        {
            identifyMain();
        }

        private void menInformation_Click(object sender, RoutedEventArgs e)
        {
            informationMain();
        }

        /// <summary>
        /// Passes null because no close is in progress here; window_Closing passes its own
        /// CancelEventArgs to the same method.
        /// </summary>
        private void menExit_Click(object sender, RoutedEventArgs e)
        {
            exitMain(null);
        }

        private void menAbout_Click(object sender, RoutedEventArgs e)
        {
            aboutMain();
        }

        private void menHelp_Click(object sender, RoutedEventArgs e)
        {
            helpMain();
        }

        /// <summary>
        /// A GroupNode selection takes precedence and upgrades the whole group; only when the
        /// selection is not a group is it tried as a single DeviceNode. Any other selection does
        /// nothing.
        /// </summary>
        private void tbUpgradeBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                GroupNode grpNode = mainTrv.SelectedItem as GroupNode;
                if (grpNode != null)
                {
                    upgradeGroupMain(grpNode);
                }
                else
                {
                    DeviceNode comNode = mainTrv.SelectedItem as DeviceNode;
                    if (comNode != null)
                    {
                        upgradeDeviceMain(comNode);
                    }
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Toolbar twin of menRetrieveLog_Click, with the same DeviceNode-only rule and the same
        /// error reporting.
        /// </summary>
        private void tbRetLogBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                DeviceNode comNode = null;
                comNode = mainTrv.SelectedItem as DeviceNode;
                if (comNode != null)
                {
                    retrieveLogMain(comNode);
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        private void tbIdentifyBtn_Click(object sender, RoutedEventArgs e)
        {
            identifyMain();
        }

        private void tbInformationBtn_Click(object sender, RoutedEventArgs e)
        {
            informationMain();
        }

        private void tbAboutBtn_Click(object sender, RoutedEventArgs e)
        {
            aboutMain();
        }

        private void tbHelpBtn_Click(object sender, RoutedEventArgs e)
        {
            helpMain();
        }

        private void tbExitBtn_Click(object sender, RoutedEventArgs e)
        {
            exitMain(null);
        }

        /// <summary>
        /// SourceInitialized is raised once the window's Win32 handle exists, so the handle is
        /// valid here. Adding the hook at this point lets WndProc see WM_DEVICECHANGE before
        /// window_Loaded registers for device notifications.
        /// </summary>
        private void window_SourceInitialized(object sender, EventArgs e)
        {
            IntPtr WinHandle;
            HwndSource HWNDSource;
            try
            {
                WinHandle = new WindowInteropHelper(this).Handle;
                HWNDSource = HwndSource.FromHwnd(WinHandle);
                HWNDSource.AddHook(WndProc);
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Registration needs the window handle, which exists by this point because
        /// SourceInitialized has already run.
        /// </summary>
        private void window_Loaded(object sender, RoutedEventArgs e)
        {
            RegisterDeviceNotification();
        }

        /// <summary>
        /// The window's CancelEventArgs are handed to exitMain, which gives it the means to cancel
        /// the close by setting Cancel.
        /// </summary>
        private void window_Closing(object sender, CancelEventArgs e)
        {
            try
            {
                exitMain(e);
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Asks Windows to send this window WM_DEVICECHANGE messages for one device interface
        /// class. The filter structure is built in managed memory and then copied into unmanaged
        /// memory, because RegisterDeviceNotification takes a raw pointer rather than a managed
        /// object.
        /// </summary>
        private void RegisterDeviceNotification()
        {
            try
            {
                var notificationFilter = new Win32.DEVICE_BROADCAST_DEVICEINTERFACE();

                // dbcc_size must hold the marshalled size of the whole structure, and the same
                // size is used for the unmanaged buffer below.
                var notificationFilterSize = Marshal.SizeOf(notificationFilter);
                notificationFilter.dbcc_size = notificationFilterSize;
                notificationFilter.dbcc_devicetype = Win32.DBT_DEVICETYPE.DBT_DEVTYP_DEVICEINTERFACE;
                notificationFilter.dbcc_reserved = 0;
                // Only interfaces of the class given by Win32.GUID_DEVINTERFACE_HID are reported,
                // so other device classes produce no notification from this registration.
                notificationFilter.dbcc_classguid = Win32.GUID_DEVINTERFACE_HID;
                notificationFilter.dbcc_name = 0;

                var buffer_ptr = Marshal.AllocHGlobal(notificationFilterSize);
                Marshal.StructureToPtr(notificationFilter, buffer_ptr, true);

                IntPtr WinHandle = new WindowInteropHelper(this).Handle;
                // DEVICE_NOTIFY_WINDOW_HANDLE tells Windows that the first argument is a window
                // handle, so notifications arrive as window messages and are read by WndProc.
                IntPtr notificationHandle = Win32.RegisterDeviceNotification(WinHandle, buffer_ptr, Win32.DEVICE_NOTIFY_WINDOW_HANDLE);

                // A zero handle means registration failed and no device events will arrive. The
                // message box shows the raw Win32 error number.
                if (notificationHandle == IntPtr.Zero)
                {
                    this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                    {
                        CustomMessageBox.Show(Win32.GetLastError().ToString(), "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                    }));
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Hook added in window_SourceInitialized. Only WM_DEVICECHANGE is handled; for every other
        /// message, handled is left as WPF passed it, so WPF processes those messages normally. The
        /// return value is always IntPtr.Zero.
        /// </summary>
        private IntPtr WndProc(IntPtr hWnd, int msg, IntPtr wParam,IntPtr lParam, ref bool handled)
        {
            try
            {
                switch (msg)
                {
                    case Win32.WM_DEVICECHANGE:
                        OnDeviceChange(ref msg, wParam, lParam);
                        // Marking the message handled stops WPF from passing WM_DEVICECHANGE on to
                        // its own processing.
                        handled = true;
                        break;
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
            return IntPtr.Zero;
        }

        /// <summary>
        /// wParam carries the event type, and only arrival and remove-complete are acted on. lParam
        /// points to a broadcast structure whose first 32-bit field is its size and whose second is
        /// the device type. Interface notifications carry a device path after those fields.
        /// </summary>
        private void OnDeviceChange(ref int msg, IntPtr WParam, IntPtr LParam)
        {
            try
            {
                int EventType = (int)WParam;
                if (EventType == Win32.DBT_DEVICEARRIVAL || EventType == Win32.DBT_DEVICEREMOVECOMPLETE)
                {
                    var marshalledBytes = (Win32.DEVICE_BROADCAST_HEADER)Marshal.PtrToStructure(LParam, typeof(Win32.DEVICE_BROADCAST_HEADER));
                    // These raw reads take the structure size from offset 0 and the device type
                    // from offset 4, matching the broadcast header layout.
                    int addInfoSize = Marshal.ReadInt32(LParam, 0);
                    int DeviceType = Marshal.ReadInt32(LParam, 4);
                    String DevicePath = "";
                    if (DeviceType == Win32.DBT_DEVTYP_DEVICEINTERFACE)
                    {
                        var DeviceIterface = (Win32.DEVICE_BROADCAST_DEVICEINTERFACE2)Marshal.PtrToStructure(LParam, typeof(Win32.DEVICE_BROADCAST_DEVICEINTERFACE2));
                        // The interface name is upper-cased so that the fixed substring test below
                        // and the dictionary key building work on one case.
                        DevicePath = new string(DeviceIterface.dbcc_name).ToUpper();

                        // A Windows device interface path has the form \\?\HID#<hardware
                        // ids>#<instance>#{class guid}. Splitting on '#' gives words[0] =
                        // "\\?\HID", words[1] = the hardware id part and words[2] = the instance
                        // part; both are used to build the lookup key.
                        String[] words = DevicePath.Split("#".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                        // The revision ID is read from the registry for this hardware id and
                        // instance, then combined with the hardware id into the key used in
                        // supDevicesDict.
                        string revId = AccyUtils.GetUSBRevisionIDFromRegistry(words[1], words[2]);
                        string notifyKey = AccyUtils.BuildUSBLookupKey(words[1], revId);

                        // A device counts as supported if its key matches exactly, if any
                        // dictionary key starts with it (ignoring case), or if the path contains
                        // the one fixed VID/PID string. Arrivals and removals of all other HID
                        // devices are ignored.
                        if (supDevicesDict.ContainsKey(notifyKey) || supDevicesDict.Keys.Any(k => k.StartsWith(notifyKey, StringComparison.OrdinalIgnoreCase)) || DevicePath.Contains("VID_03EB&PID_2FF6"))
                        {
                            // On removal, currentDeviceReset is raised and the serial connection
                            // is closed. currentDevice is passed by ref, so the helper can replace
                            // the field itself.
                            if (EventType == Win32.DBT_DEVICEREMOVECOMPLETE)
                            {
                                currentDeviceReset = true;
                                AccyUtils.DisconnectRS232(ref currentDevice);
                            }
                            // While Upgrade reports an upgrade in progress, neither arrival nor
                            // removal rebuilds the tree or the toolbar state.
                            if (!Upgrade.getOverallUpgradeStatus())
                            {
                                UpdateTreeView();
                                ResetMenuToolBar();
                            }
                        } 
                    }
                }
            }
            catch (Exception ex)
            {
                // RunWorkerAsync throws an exception with this text when its BackgroundWorker is
                // still running. An exception carrying exactly this message ends the handler with
                // no message box and no debug output.
                if(ex.Message.Trim() == "This BackgroundWorker is currently busy and cannot run multiple tasks concurrently.")
                {
                    return;
                }
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Serial data handler; the sender must be a SerialPort or the cast throws. The 20 ms sleep
        /// gives more bytes of the same burst time to arrive, and then everything in the receive
        /// buffer is read at once. Each call passes only the bytes read here, so a frame split
        /// across two reads is parsed as two separate buffers.
        /// </summary>
        private void ReadUSBData(object sender, EventArgs ea)
        {
            try 
            {
                int count = 0;
                byte[] localBuffer = null;
                // If more data are still showing up, wait.
                Thread.Sleep(20);
                if ((count = ((SerialPort)sender).BytesToRead) > 0)
                {
                    localBuffer = new byte[count];
                    ((SerialPort)sender).Read(localBuffer, 0, count);
                    if (localBuffer != null)
                    {
                        // Logs each received chunk as hex before it is parsed.
                        System.Diagnostics.Debug.WriteLine("RX: " + AccyUtils.ByteArrayToHexString(localBuffer));
                        ProcessUSBData(localBuffer);
                        localBuffer = null;
                    }
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Scans one received buffer for frames made of a 16-bit start value, a type byte, an
        /// origin byte, a 16-bit opcode, a 16-bit payload length, the payload and a 16-bit CRC.
        /// Each frame that passes the CRC check updates fields shared with the rest of Main. Bytes
        /// that do not begin a frame are skipped.
        /// </summary>
        private void ProcessUSBData(byte[] message)
        {
            try 
            {
                byte b = 0;
                byte type = 0;
                byte origin = 0;
                ushort seqNo = 0;
                ushort opcode = 0;
                ushort dataLength = 0;
                ushort crc = 65535;
                ushort msgCRC = 0;
                // Store the offset
                int offset = 0;
                // offset and numBytesToRead are passed by ref to every buffer_* helper, and the
                // loop runs until numBytesToRead reaches zero.
                int numBytesToRead = message.Length;
                while (numBytesToRead > 0)
                {
                    // Look for the Header
                    if (buffer_peek_u8(message, ref offset, ref numBytesToRead, ref b) == 0 && (b == 0xF8 || b == 0xFB))
                    {
                        buffer_read_u16(message, ref offset, ref numBytesToRead, ref seqNo);
                        // Only 0xF800 is parsed as a frame. Any other 16-bit value is consumed and
                        // dropped, and the scan resumes just after it.
                        switch (seqNo)
                        {
                            case 0xF800:
                                buffer_read_u8(message, ref offset, ref numBytesToRead, ref type);
                                buffer_read_u8(message, ref offset, ref numBytesToRead, ref origin);
                                buffer_read_u16(message, ref offset, ref numBytesToRead, ref opcode);
                                buffer_read_u16(message, ref offset, ref numBytesToRead, ref dataLength);

                                // The frame is rebuilt in a local array so the CRC can be computed
                                // over a contiguous header and payload: header at offsets 0 to 7,
                                // payload from 8, CRC after the payload. For example, dataLength 3
                                // gives a 13-byte array with the payload at 8 to 10 and the CRC at
                                // 11 and 12.
                                byte[] data = new byte[8 + dataLength + 2]; // header, data, CRC
                                writeUInt16(data, 0, seqNo);
                                writeByte(data, 2, type);
                                writeByte(data, 3, origin);
                                writeUInt16(data, 4, opcode);
                                writeUInt16(data, 6, dataLength);
                                for (int j = 0; j < dataLength; ++j)
                                {
                                    buffer_read_u8(message, ref offset, ref numBytesToRead, ref b);
                                    writeByte(data, j + 8, b);
                                }
                                buffer_read_u16(message, ref offset, ref numBytesToRead, ref msgCRC);
                                writeUInt16(data, dataLength + 8, msgCRC);

                                // The CRC is computed over the 8 header bytes plus the payload,
                                // seeded with 65535, and compared with the received value. A
                                // mismatching frame changes no state and is only logged.
                                crc = CalculateCRC(data, dataLength + 8, 65535);
                                if (crc == msgCRC)
                                {
                                    // Type 0x00 frames are dispatched on the first payload byte,
                                    // data[8]. The listed non-zero types clear deviceInfo, and any
                                    // type not listed (for example 0x0A or anything above 0x13)
                                    // changes nothing.
                                    switch (type)
                                    {
                                        case 0x00:
                                            switch (data[8])
                                            {
                                                case 0x0F:
                                                    // data[9] selects the model. Values 2 to 5 are
                                                    // stored, and data[10] then sets
                                                    // channel_knob_support to 0 or 1; any other data[10]
                                                    // leaves the previous setting. Values 0 and 1 are
                                                    // stored as they are, and anything else stores 0xFF.
                                                    switch (data[9])
                                                    {
                                                        case 0x02:
                                                        case 0x03:
                                                        case 0x04:
                                                        case 0x05:
                                                            rt_model = data[9];
                                                            if (data[10] == 0x00)
                                                            {
                                                                channel_knob_support = 0x00;
                                                            }
                                                            else if (data[10] == 0x01)
                                                            {
                                                                channel_knob_support = 0x01;
                                                            }
                                                            break;
                                                        case 0x00:
                                                            rt_model = 0x00;
                                                            break;
                                                        case 0x01:
                                                            rt_model = 0x01;
                                                            break;
                                                        default:
                                                            rt_model = 0xFF;
                                                            break;
                                                    }
                                                    break;
                                                case 0x81:
                                                    break;
                                                case 0xC2:
                                                    // data[9] is a byte count: that many bytes starting
                                                    // at data[10] become deviceInfo. For example,
                                                    // data[9] = 4 copies data[10] to data[13].
                                                    deviceInfo = new byte[data[9]];
                                                    Array.Copy(data, 10, deviceInfo, 0, data[9]);
                                                    break;
                                                case 0x84:
                                                    // data.Length equals dataLength + 10, so the copy
                                                    // takes dataLength − 1 bytes starting at data[9].
                                                    // These are the payload after its first byte,
                                                    // without the trailing CRC. For example, dataLength
                                                    // 5 gives a 15-byte frame and a 4-byte subData taken
                                                    // from offsets 9 to 12.
                                                    byte[] subData = new byte[data.Length - 11];
                                                    Array.Copy(data, 9, subData, 0, data.Length - 11);
                                                    // The unpack routine depends on the acmpVer of the
                                                    // current product's configuration: 0 uses
                                                    // unpackCodeplugData, and any other value uses
                                                    // unpackCodeplugData_Ver1. cpRead is set only after
                                                    // unpacking returns, so an exception during
                                                    // unpacking leaves it unset.
                                                    if (Main.configInfo[apsInfo.product].acmpVer == 0)
                                                    {
                                                        codeplug.unpackCodeplugData(apsInfo.product, subData);
                                                    }
                                                    else
                                                    {
                                                        codeplug.unpackCodeplugData_Ver1(apsInfo.product, subData);
                                                    }
                                                    apsInfo.cpRead = true;
                                                    break;
                                                case 0x85:
                                                    // A 0x85 reply sets apsInfo.cpWrite; no payload
                                                    // bytes are read.
                                                    apsInfo.cpWrite = true;
                                                    break;
                                                case 0x82:
                                                    break;
                                                case 0x83:
                                                    break;
                                            }
                                            break;
                                        case 0x01:
                                        case 0x02:
                                        case 0x03:
                                        case 0x04:
                                        case 0x05:
                                        case 0x06:
                                        case 0x07:
                                        case 0x08:
                                        case 0x09:
                                        case 0x0B:
                                        case 0x0C:
                                        case 0x0D:
                                        case 0x0E:
                                        case 0x0F:
                                        case 0x10:
                                        case 0x11:
                                        case 0x12:
                                        case 0x13:
                                            // Frames of these types clear deviceInfo, whatever
                                            // their payload.
                                            deviceInfo = null;
                                            break;
                                    }
                                }
                                else
                                {
                                    System.Diagnostics.Debug.WriteLine(" Invalid CRC!!!");
                                }
                                break;
                        }
                    }
                    else
                    {
                        buffer_read_u8(message, ref offset, ref numBytesToRead, ref b);
                    }
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

      /// <summary>
      /// Builds the codeplug field table from the encrypted resource file, one worksheet per
      /// product and one row per field. If the file is missing, a message is shown and nothing is
      /// loaded, leaving cpDict and the item counts untouched. Any exception stops the load at the
      /// row where it happened.
      /// </summary>
      private void CreateCodeplugFields()
      {
         try
         {
            if (!File.Exists(AppConstants.DEFAULT_RESOURCE_FILE))
            {
               CustomMessageBox.Show(Main.MainHandler.WPFHandler, "File: " + AppConstants.DEFAULT_RESOURCE_FILE + " does not exist!!!" + Environment.NewLine + "Configuration tool will be disabled.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
               return;
            }
            // Do the Decryption
            XmlDocument xmlDoc = new XmlDocument();
            // Whitespace nodes are kept as loaded, so the document passed to Decrypt matches the
            // file's content exactly.
            xmlDoc.PreserveWhitespace = true;
            xmlDoc.Load(AppConstants.DEFAULT_RESOURCE_FILE);
            RijndaelManaged rm = new RijndaelManaged();
            byte[] key = System.Text.Encoding.UTF8.GetBytes("RESOURCE_PASSWORD_PLACEHOLDER");
            byte[] salt = System.Text.Encoding.UTF8.GetBytes("RESOURCE_SALT_PLACEHOLDER");

            // Both the IV and the key come from one PasswordDeriveBytes stream, and each GetBytes
            // call continues where the previous one stopped. The IV (BlockSize/8, 16 bytes for the
            // default 128-bit block) is drawn first and the key (KeySize/8, 32 bytes for the
            // default 256-bit key) second. Swapping the two calls yields a different key and IV,
            // and decryption would fail.
            PasswordDeriveBytes pdb = new PasswordDeriveBytes(key, salt);
            rm.IV = pdb.GetBytes(rm.BlockSize / 8);
            rm.Key = pdb.GetBytes(rm.KeySize / 8);

            Accessory.Programming.Software.Main.Decrypt(xmlDoc, rm);

            // The decrypted document is written to the temp folder so XmlTextReader can stream it;
            // the file is deleted once reading ends.
            string path = System.IO.Path.GetTempPath() + @"resource_temp.xml";
            xmlDoc.Save(path);

            XmlTextReader textReader = null;
            textReader = new XmlTextReader(path);
            // With no XmlResolver, no external resources referenced by the file are fetched.
            // WhitespaceHandling.None drops whitespace nodes, so Read stops only on elements, text
            // and end tags.
            textReader.XmlResolver = null;
            textReader.WhitespaceHandling = WhitespaceHandling.None;
            string[] strName = null;
            int cellCount = 0;
            accycp.Element newEntry = null;
            while (textReader.Read())
            {
               // Move around the XML document
               switch (textReader.NodeType)
               {
                  case XmlNodeType.Element:
                     if (textReader.Name == "Worksheet")
                     {
                        // The worksheet name is split on '=' and its first part is later parsed as
                        // the product number for every row in this sheet. For example, a name of
                        // "3" gives product 3.
                        strName = textReader.GetAttribute("ss:Name").Split("=".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                        // Skips everything up to the end of the worksheet's first Row, so the
                        // header row never becomes an entry.
                        while (textReader.Read())
                        {
                           if (textReader.NodeType == XmlNodeType.EndElement && textReader.Name == "Row")
                           {
                              break;
                           }
                        }

                        while (textReader.Read())
                        {
                           if (textReader.NodeType == XmlNodeType.EndElement && textReader.Name == "Worksheet")
                           {
                              break;
                           }
                           else
                           if (textReader.NodeType == XmlNodeType.Element && textReader.Name == "Row")
                           {
                              // Every Row starts a fresh Element and resets the column counter, so
                              // values from one row never carry into the next.
                              cellCount = 0;
                              newEntry = new accycp.Element();
                           }
                           if (textReader.NodeType == XmlNodeType.Element && textReader.Name == "Cell")
                           {
                              // Cells that carry ss:Index jump straight to that column, because
                              // empty cells before them are not written out; other cells count up
                              // by one. For example, after column 2 a cell with Index 5 is column
                              // 5, and the next unindexed cell is column 6.
                              if (textReader.GetAttribute("ss:Index") != null)
                              {
                                 cellCount = Convert.ToInt16(textReader.GetAttribute("ss:Index"));
                              }
                              else
                              {
                                 cellCount += 1;
                              }
                           }
                           if (textReader.NodeType == XmlNodeType.Element && textReader.Name == "Data")
                           {
                              // Moves to the Data element's text. An empty Data element has no
                              // text node, so that field keeps its default.
                              textReader.Read();
                              if (textReader.NodeType == XmlNodeType.Text && textReader.HasValue)
                              {
                                 // Maps the column number to an Element field, from 1 = index to
                                 // 18 = dialog.
                                 switch (cellCount)
                                 {
                                    case 1:
                                       newEntry.index = Convert.ToUInt16(textReader.Value);
                                       break;
                                    case 2:
                                       newEntry.tag = textReader.Value.Trim();
                                       break;
                                    case 3:
                                       newEntry.type = textReader.Value.Trim();
                                       break;
                                    case 4:
                                       // Splits a size written as "8[4]" on the brackets into size
                                       // 8 and sizeArrLength 4; a plain "16" sets only size.
                                       String[] words = textReader.Value.Trim().Split("[]".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                       newEntry.size = Convert.ToByte(words[0]);
                                       if (words.Length > 1)
                                       {
                                          newEntry.sizeArrLength = Convert.ToByte(words[1]);
                                       }
                                       break;
                                    case 5:
                                       newEntry.q_format = Convert.ToByte(textReader.Value);
                                       break;
                                    case 6:
                                       newEntry.label = textReader.Value.Trim();
                                       break;
                                    case 7:
                                       newEntry.datatype = textReader.Value.Trim();
                                       break;
                                    case 8:
                                       newEntry.items = textReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                       break;
                                    case 9:
                                       // Values are parsed as hex only when column 7 set datatype
                                       // to "Hexadecimal". This works because cells are read left
                                       // to right, so column 7 is always read before this column.
                                       // For example, "0A;1F" gives 10 and 31, while a decimal
                                       // "1;2" gives 1 and 2.
                                       String[] tokens = textReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                       decimal[] items = new decimal[tokens.Length];
                                       for (int i = 0; i < items.Length; ++i)
                                       {
                                          if (newEntry.datatype == "Hexadecimal")
                                          {
                                             items[i] = (decimal) uint.Parse(tokens[i], NumberStyles.AllowHexSpecifier);
                                          }
                                          else
                                          {
                                             items[i] = (decimal) uint.Parse(tokens[i], NumberStyles.Integer);
                                          }
                                    }
                                       newEntry.itemValues = items;
                                       break;
                                    case 10:
                                       // Uses the same datatype test as the item values. Both
                                       // minimum and maximum must fit a uint, so negative limits
                                       // cannot be expressed.
                                       if (newEntry.datatype == "Hexadecimal")
                                       {
                                          newEntry.minimum = (decimal) uint.Parse(textReader.Value, NumberStyles.AllowHexSpecifier);
                                       }
                                       else
                                       {
                                          newEntry.minimum = (decimal) Convert.ToUInt32(textReader.Value);
                                       }
                                       break;
                                    case 11:
                                       if (newEntry.datatype == "Hexadecimal")
                                       {
                                          newEntry.maximum = (decimal) uint.Parse(textReader.Value, NumberStyles.AllowHexSpecifier);
                                       }
                                       else
                                       {
                                          newEntry.maximum = (decimal) Convert.ToUInt32(textReader.Value);
                                       }
                                       break;
                                    case 12:
                                       // The step is always read as a decimal uint, even for
                                       // hexadecimal fields.
                                       newEntry.step = (decimal) Convert.ToUInt32(textReader.Value);
                                       break;
                                    case 13:
                                       // Each default is copied into value, so a new entry starts
                                       // at its defaults. Non-hex defaults go through
                                       // Convert.ToDecimal and may be fractional or negative,
                                       // unlike the uint-only limits.
                                       String[] wordsDefault = textReader.Value.Trim().Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                       newEntry.defaultValue = new decimal[wordsDefault.Length];
                                       newEntry.value = new decimal[wordsDefault.Length];
                                       for (int i = 0; i < wordsDefault.Length; ++i)
                                       {
                                          if (newEntry.datatype == "Hexadecimal")
                                          {
                                             newEntry.defaultValue[i] = (decimal) uint.Parse(wordsDefault[i], NumberStyles.AllowHexSpecifier);
                                          }
                                          else
                                          {
                                             newEntry.defaultValue[i] = Convert.ToDecimal(wordsDefault[i]);
                                          }
                                       newEntry.value[i] = newEntry.defaultValue[i];
                                    }
                                       break;
                                    case 14:
                                       newEntry.component = textReader.Value.Trim();
                                       break;
                                    case 15:
                                       // Any non-zero value counts as true.
                                       if (Convert.ToByte(textReader.Value) == 0)
                                       {
                                          newEntry.edit = false;
                                       }
                                       else
                                       {
                                          newEntry.edit = true;
                                       }
                                       break;
                                    case 16:
                                       if (Convert.ToByte(textReader.Value) == 0)
                                       {
                                          newEntry.show = false;
                                       }
                                       else
                                       {
                                          newEntry.show = true;
                                       }
                                       break;
                                    case 17:
                                       newEntry.description = textReader.Value.Trim();
                                       // The text "N/A" marks a missing description and is stored
                                       // as an empty string.
                                       if (newEntry.description == "N/A")
                                       {
                                          newEntry.description = string.Empty;
                                       }
                                       break;
                                    case 18:
                                       newEntry.dialog = textReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                       string[] lines = Regex.Split(newEntry.description, "\n");
                                       break;
                                    default:
                                       // A column outside 1 to 18 shows a message; reading then
                                       // carries on with the next node.
                                       CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Problem loading resource file!!!", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                       break;
                                 }
                              }
                           }
                           // Only rows whose tag was set are stored. The tag gets the worksheet's
                           // product number appended, so the same tag on two sheets gives distinct
                           // keys, for example X on sheet 3 becomes X_3. The same tag twice on one
                           // sheet makes Dictionary.Add throw, which ends the whole load.
                           if (textReader.NodeType == XmlNodeType.EndElement && textReader.Name == "Row" && newEntry.tag != null)
                           {
                              newEntry.product = Convert.ToUInt16(strName[0]);
                              newEntry.tag = newEntry.tag.Trim() + "_" + newEntry.product.ToString();
                              // Controls are created only for shown entries, and the type text
                              // selects the control. An unrecognised type gets a label but no
                              // input. Hidden entries are still stored in cpDict.
                              if (newEntry.show == true)
                              {
                                 AddLabel(newEntry);
                                 if (newEntry.type == "ComboBox")
                                 {
                                    AddComboBox(newEntry);
                                 }
                                 else if (newEntry.type == "NumericUpDown")
                                 {
                                    AddNumericUpDown(newEntry);
                                 }
                                 else if (newEntry.type == "HexNumericUpDown")
                                 {
                                    AddHexUpDown(newEntry);
                                 }
                                 else if (newEntry.type == "CheckBox")
                                 {
                                    AddCheckBox(newEntry);
                                 }
                                 else if (newEntry.type == "TextBox")
                                 {
                                    AddTextBox(newEntry);
                                 }
                              }
                              codeplug.cpDict.Add(newEntry.tag.Trim(), newEntry);
                              // An ALL_PRODUCTS entry adds one to the count of every product from
                              // 0 to MAX_PRODUCTS − 1; any other entry adds one to its own product
                              // only.
                              if (newEntry.product == ALL_PRODUCTS)
                              {
                                 for (int i = 0; i < MAX_PRODUCTS; ++i)
                                 {
                                    codeplug.cpItemsCount[i] += 1;
                                 }
                              }
                              else
                              {
                                 codeplug.cpItemsCount[newEntry.product] += 1;
                              }
                           }
                        }
                     }
                     break;
                  case XmlNodeType.Text:
                  case XmlNodeType.Comment:
                  case XmlNodeType.EndElement:
                     break;
               }
            }

            // Runs once after all worksheets, so every product gets the same extra 2 whatever rows
            // were read.
            for (int i = 0; i < MAX_PRODUCTS; ++i)
            {
                codeplug.cpItemsCount[i] += 2; // frequency correction item has 2 element
            }

            // The reader must be closed first, because an open reader keeps the temp file in use
            // and the delete would fail.
            textReader.Close();
            System.IO.File.Delete(path);
         }
         catch (Exception ex)
         {
            System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
            {
                CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
            }));
         }
      }
   }
}
