/*
 * Reads and writes accessory device configuration over a serial link and opens the Configuration
 * and Audio tabs of the main window. It also runs Bluetooth discovery and builds the tree's
 * context menu items and their handlers. Reading and writing both open currentDevice, subscribe
 * ReadUSBData, send ACMP requests, and then sleep-poll a flag in apsInfo (cpRead or cpWrite) that
 * these methods only clear, never set. Their finally blocks unsubscribe and disconnect, so
 * currentDevice is held only for the length of one operation. The product's configInfo entry
 * selects the code paths: whether the feature is supported, whether factory test mode is entered
 * first, and whether the codeplug moves in one packed request or element by element.
 */
using System;
using rs232;
using System.Linq;
using System.IO.Ports;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Media;
using System.Diagnostics;
using accyUtils;
using accycp;
using zaltaVex;
using InTheHand.Net.Sockets;
using InTheHand.Net;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Text.RegularExpressions;
using apsUtils;

namespace Accessory.Programming.Software
{
    public partial class Main : System.Windows.Window
    {
        /// <summary>
        /// Reads the selected USB device's codeplug and, if the read is confirmed within about five
        /// seconds, rebuilds configNode and opens a Configuration tab. Nothing here sets
        /// apsInfo.cpRead to true, so success depends on other code setting it while this thread
        /// sleeps.
        /// </summary>
        private void configurationMain()
        {
            try
            {
                DeviceNode selNode = null;
                selNode = mainTrv.SelectedItem as DeviceNode;                

                // apsInfo.product is the key later used to index configInfo and to filter codeplug
                // elements by product, so it must be set before either happens.
                apsInfo.product = (byte)selNode.Product.ProductID;

                // Products whose configInfo entry has configuration false get a message and return
                // before any port is opened; the finally block still runs on that return.
                if((selNode != null) && 
                    !configInfo[selNode.Product.ProductID].configuration)
                {
                    apsUtils.CustomMessageBox.Show("Configuration is not supported for this device."
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }

                if (selNode != null)
                {
                    bool rc = false;
                    // Opens currentDevice with the application's baud rate and data bits, no
                    // parity and one stop bit. It is passed by ref so the helper can replace the
                    // shared field.
                    rc = AccyUtils.ConnectRS232(ref currentDevice, selNode.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
                    if (rc)
                    {
                        // The handler is attached before any request is written, so a reply that
                        // arrives right after a write can reach it.
                        currentDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                        // Only products flagged with sendFactoryTest enter Atmel test mode first,
                        // followed by a 500 ms pause before the next command.
                        if (configInfo[selNode.Product.ProductID].sendFactoryTest)
                        {
                            AccyUtils.EnterAtmelTestMode(currentDevice);
                            Thread.Sleep(500);
                        }

                        // The flag is cleared before any request is sent, so a true value left
                        // over from an earlier operation cannot count as this read's reply.
                        apsInfo.cpRead = false;

                        try
                        {
                            AccyUtils.EnableAccessUSB(currentDevice, AccyUtils.TestCommands.Access_Types.Atmel, "Factory");
                            Thread.Sleep(500);

                            // With acmpVer 0 the whole codeplug is requested with one readcp
                            // command. Any other value sends one request per editable element of
                            // this product, using acmp_version_1.
                            if (configInfo[apsInfo.product].acmpVer == 0)
                            {
                                // The payload is the single readcp command byte. The request
                                // buffer is the payload plus 9 bytes for ConstructACMPRequest to
                                // fill around it, so 1 + 9 = 10 bytes here.
                                byte[] acmpBa = new byte[1];
                                AccyUtils.writeByte(acmpBa, 0, (byte)AccyUtils.TestCommands.Device_Common_Commands.readcp);
                                byte[] acmp_req = new byte[9
                                    + acmpBa.Length];
                                AccyUtils.ConstructACMPRequest(acmp_req, (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_test_mode_cmd,
                                                                           (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_request_command,
                                                                           (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_version,
                                                                           acmpBa);

                                currentDevice.writeData(acmp_req);

                                // Polls every 100 ms for at most 50 rounds, about five seconds,
                                // and leaves as soon as cpRead turns true. On timeout the flag
                                // stays false and the failure message below is shown.
                                for (int i = 0; i < 50; i++)
                                {
                                    Thread.Sleep(100);

                                    if (apsInfo.cpRead)
                                        break;
                                }
                            }
                            else
                            {
                                // Only elements with edit set whose product matches the selected
                                // device are requested. Each payload is readcp followed by the
                                // element's UInt16 index, so 3 bytes, and the request is 3 + 9 =
                                // 12 bytes.
                                foreach (KeyValuePair<string, accycp.Element> entry in codeplug.cpDict)
                                {
                                    Element el = entry.Value;

                                    if (el.edit && (el.product == apsInfo.product))
                                    {
                                        byte[] acmpBa = new byte[3];
                                        AccyUtils.writeByte(acmpBa, 0, (byte)AccyUtils.TestCommands.Device_Common_Commands.readcp);
                                        AccyUtils.writeUInt16(acmpBa, 1, el.index);

                                        byte[] acmp_req = new byte[9 + acmpBa.Length];

                                        AccyUtils.ConstructACMPRequest(acmp_req, (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_test_mode_cmd,
                                                                                   (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_request_command,
                                                                                   (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_version_1, 
                                                                                   acmpBa);

                                        currentDevice.writeData(acmp_req);

                                        // Leaves 100 ms between successive element requests.
                                        Thread.Sleep(100);
                                    }
                                }

                                // A single wait of up to about five seconds follows all the
                                // requests. It checks only the one cpRead flag.
                                for (int i = 0; i < 50; i++)
                                {
                                    Thread.Sleep(100);

                                    if (apsInfo.cpRead)
                                        break;
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // A failure while sending is only logged. Control falls through to the
                            // cpRead check, so the user sees the read-failure message unless
                            // cpRead had already been set.
                            Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);
                        }

                        if (apsInfo.cpRead)
                        {
                            // The codeplug controls are refreshed from the read data before the
                            // right panel is cleared and the new tab is built.
                            UpdateCodeplugControls();

                            // cpRead is reset once consumed, so the next read starts from false.
                            apsInfo.cpRead = false;
                            CleanUpRightPanel();

                            Configuration config = new Configuration();

                            int count = configNode.Devices.Count;

                            // Removes the previous device's codeplug sections from configNode.
                            // Removing from the last index down keeps the remaining indices valid
                            // during the loop.
                            for(int i =(count-1); i>=0; i--)                            
                                configNode.Devices.RemoveAt(i);

                            // The icon name is built from the product ID, so product 5 gives
                            // "Images\\accy_icon5.png".
                            configNode.IconPath = "Images\\accy_icon" + selNode.Product.ProductID.ToString() + ".png";
                            configNode.Text = selNode.Text;
                            configNode.ProductID = selNode.Product.ProductID;
                            
                            // Each cpComponents entry has the form "name:iconId". For example,
                            // "Audio:2" gives a node with text "Audio" and icon
                            // "Images\\cp_icon2.ico". An entry with no colon makes cpSec[1] throw,
                            // and the outer catch reports it.
                            foreach (string item in configInfo[selNode.Product.ProductID].cpComponents)
                            {
                                string[] cpSec = Regex.Split(item, ":");
                                DeviceNode cpNode = new DeviceNode();
                                cpNode.IconPath = "Images\\cp_icon" + cpSec[1] + ".ico";
                                cpNode.Text = cpSec[0];
                                configNode.Devices.Add(cpNode);
                            }

                            // The tree in the new Configuration view is bound to ConfigList.
                            config.codeplugTrv.ItemsSource = ConfigList;

                            //create configuration tab
                            CloseableTabItem newTab = new CloseableTabItem((BoolReference)false);
                            newTab.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                            newTab.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                            newTab.Header = "Configuration";
                            newTab.FontSize = 15;
                            newTab.Content = config;
                            newTab.VerticalContentAlignment = VerticalAlignment.Stretch;
                            newTab.HorizontalContentAlignment = HorizontalAlignment.Stretch;
                            // Setting IsSelected before the tab is added makes the new tab the
                            // active one once it appears.
                            newTab.IsSelected = true;
                            rightTabCtrl.Items.Add(newTab);

                            closeMen.IsEnabled = true;

                            DisableControls();

                            // The write button and write menu are enabled after DisableControls,
                            // so whatever that call disables, these two end up usable for writing
                            // the configuration back.
                            tbWriteBtn.IsEnabled = true;
                            writeMen.IsEnabled = true;
                        }
                        else
                        {
                            // Reached when cpRead is still false after the wait, whether the cause
                            // was a timeout or a failure caught above.
                            apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler
                                , "Unable to read the device configuration.  Please reconnect USB cable and try again."
                                , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                        }
                    }
                    else
                    {
                        apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler
                            , "Unable to connect to device.  Please reconnect USB cable and try again."
                            , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception in the method is logged and reported as error 1015. The message
                // box is shown through Dispatcher.Invoke at Background priority.
                Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + e.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
            finally
            {
                // Runs on every exit, including the early returns. The handler is removed with a
                // new delegate instance, which works because delegate equality compares target and
                // method. The port is closed only if it is still connected.
                if ((currentDevice != null) && currentDevice.isDeviceConnected())
                {
                    currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                    AccyUtils.DisconnectRS232(ref currentDevice);
                }
            }
        }

        /// <summary>
        /// Opens an Audio tab for either a USB device node or a Bluetooth group node selected in
        /// the tree. No port is opened here; the Audio view receives the node and the connection
        /// type.
        /// </summary>
        private void audioMain()
        {
            try
            {
                DeviceNode selNode = mainTrv.SelectedItem as DeviceNode;
                GroupNode selBtNode = mainTrv.SelectedItem as GroupNode;

                // Any other kind of selection, or none at all, returns silently.
                if ((selNode == null)
                 && (selBtNode == null))
                    return;

                // The capability check applies only to USB device nodes; Bluetooth group nodes
                // skip it.
                if (selNode != null && !configInfo[selNode.Product.ProductID].audio)
                {
                    apsUtils.CustomMessageBox.Show("Audio is not supported for this device."
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }

                Audio audio = new Audio();
                // Audio receives the right-hand status bar text control.
                audio.sbControl = sbTextRight;

                // A group is treated as Bluetooth only when its parent's text is "BLUETOOTH", the
                // label discoverBTMain gives its type node. A group under any other parent matches
                // neither branch, so the tab opens with Audio's default connection settings.
                if ((selBtNode != null) && (selBtNode.Parent.Text == "BLUETOOTH"))
                {
                    audio.ConnectionType = AccyUtils.ConnectionType.Bluetooth;
                    audio.BtNode = selBtNode;
                }
                else if (selNode != null)
                {
                    audio.ConnectionType = AccyUtils.ConnectionType.Usb;
                    audio.UsbNode = selNode;
                }

                CloseableTabItem newTab = new CloseableTabItem((BoolReference)true);
                newTab.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
                newTab.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
                newTab.Header = "Audio";
                newTab.FontSize = 15;
                newTab.Content = audio;
                newTab.VerticalContentAlignment = VerticalAlignment.Stretch;
                newTab.HorizontalContentAlignment = HorizontalAlignment.Stretch;
                newTab.IsSelected = true;

                rightTabCtrl.Items.Add(newTab);
                // The tab is added first; DisableControls and enabling the Close menu then switch
                // the window into tab-open mode.
                DisableControls();

                closeMen.IsEnabled = true;
            }
            catch (Exception e)
            {
                Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + e.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
        }

        /// <summary>
        /// Copies the values in the configuration controls into the codeplug elements of the
        /// selected product, then writes them to the device over RS232. A success message appears
        /// only if the device acknowledged the write within writeCP's wait.
        /// </summary>
        private void writeMain()
        {
            try
            {
                DeviceNode selNode = mainTrv.SelectedItem as DeviceNode;                

                if(selNode == null)
                {
                    // With no device selected, the user is told and closeMain resets the panels
                    // before returning.
                    apsUtils.CustomMessageBox.Show("Selected device is not valid or no longer connected." + Environment.NewLine + "Please reset and try again."
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);                    
                    closeMain();
                    return;
                }

                apsInfo.product = (byte)selNode.Product.ProductID;

                //Update Data First
                foreach (KeyValuePair<string, Element> entry in codeplug.cpDict)
                {
                    // Only elements of the selected product that have show set are refreshed from
                    // their controls.
                    if ((entry.Value.product == apsInfo.product) && entry.Value.show)
                    {    
                        // The custom speaker profile checkbox on the tank audio device is stored
                        // as a one-element value: 3 when checked and 0 otherwise. The continue
                        // skips the generic numeric handling for it.
                        if ((entry.Value.product== (int)apsUtils.Defs.ProductIDs.TankAudioDevice) 
                            && (entry.Value.label == "Custom Speaker Profile") 
                            && (entry.Value.control is System.Windows.Controls.CheckBox))
                        {
                            entry.Value.value = new decimal[1];

                            if (Configuration.SpkProfileUIElements.SpkProfileCheckBox.IsChecked == true)
                            {
                                entry.Value.value[0] = 3;                                
                            }
                            else
                            {
                                entry.Value.value[0] = 0;                                
                            }

                            continue;
                        }

                        // In-range values are rounded up to the next multiple of the element's
                        // step, and the control is updated too. With value 7 and step 5: 7 % 5 =
                        // 2, so 5 − 2 = 3 is added, giving 10. An out-of-range value leaves the
                        // element's previous value in place.
                        if (entry.Value.type == "NumericUpDown")
                        {
                            NumericUpDown numCtrl = (NumericUpDown)entry.Value.control;

                            if ((numCtrl.Value >= numCtrl.Minimum) && (numCtrl.Value <= numCtrl.Maximum))
                            {
                                //make sure the value is multiple of the step value, configured for the control
                                //since the readback values may not always be valid
                                if ((numCtrl.Value % entry.Value.step) != 0)
                                {
                                    numCtrl.Value += (decimal)(int)(entry.Value.step - (numCtrl.Value % entry.Value.step));
                                }

                                entry.Value.value = new decimal[1];
                                entry.Value.value[0] = numCtrl.Value;
                            }
                        }
                        else if (entry.Value.type == "HexNumericUpDown")
                        {
                            // Uses the same step rounding for hex controls, with the difference
                            // cast to uint instead of int.
                            HexUpDown numCtrl = (HexUpDown)entry.Value.control;

                            if ((numCtrl.Value >= numCtrl.Minimum) && (numCtrl.Value <= numCtrl.Maximum))
                            {
                                //make sure the value is multiple of the step value, configured for the control
                                //since the readback values may not always be valid
                                if ((numCtrl.Value % entry.Value.step) != 0)
                                    numCtrl.Value += (decimal)(uint)(entry.Value.step - (numCtrl.Value % entry.Value.step));
                                
                                entry.Value.value = new decimal[1];
                                entry.Value.value[0] = numCtrl.Value;
                            }
                        }
                    }
                }

                if (selNode != null)
                {
                    bool rc = false;

                    rc = AccyUtils.ConnectRS232(ref currentDevice, selNode.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
                    if (rc)
                    {
                        currentDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                        // With acmpVer 0 the whole codeplug is packed, at 5 bytes per item. For
                        // example, 20 items give 100 bytes, 101 with the writecp byte, and a
                        // 110-byte request.
                        if (configInfo[apsInfo.product].acmpVer == 0)
                        {
                            byte[] acmpBa = new byte[codeplug.cpItemsCount[apsInfo.product] * 5];
                            codeplug.packCodeplugData(apsInfo.product, ref acmpBa);

                            byte[] acmpData = new byte[1 + acmpBa.Length];
                            AccyUtils.writeByte(acmpData, 0, (byte)AccyUtils.TestCommands.Device_Common_Commands.writecp);
                            AccyUtils.copyByteArr(acmpData, 1, acmpBa, 0, acmpBa.Length);

                            byte[] acmp_req = new byte[9 + acmpData.Length];
                            AccyUtils.ConstructACMPRequest(acmp_req, (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_test_mode_cmd,
                                                                       (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_request_command,
                                                                       (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_version,
                                                                       acmpData);

                            Debug.WriteLine("TX: " + AccyUtils.ByteArrayToHexString(acmp_req));
                            apsInfo.cpWrite = false;
                            // writeMain clears cpWrite, and writeCP clears it again before
                            // sending. The result is read from cpWrite after the call returns.
                            writeCP(selNode, acmp_req);
                        }
                        else
                        {
                            // Each editable element of this product is sent in its own request,
                            // stamped with the product's acmpVer as the version byte.
                            byte[] dataArray = null;
                            String hexStr = string.Empty;
                            TextBox txtBox;

                            foreach (KeyValuePair<string, accycp.Element> entry in codeplug.cpDict)
                            {
                                Element el = entry.Value;

                                if (el.edit && (el.product == apsInfo.product))
                                {
                                    Debug.WriteLine(el.tag);
                                    
                                    // TextBox fields hold hex. "0x" prefixes and all whitespace
                                    // are stripped, and a non-empty result must have a multiple of
                                    // 4 digits. For example, "0x12 34" becomes "1234" and is
                                    // accepted, while "123" is rejected.
                                    if (el.type == "TextBox")
                                    {
                                        txtBox = (TextBox)el.control;
                                        hexStr = txtBox.Text.Replace("0x", "");
                                        hexStr = System.Text.RegularExpressions.Regex.Replace(hexStr, @"\s+", "");

                                        if ((hexStr.Length > 0) && ((hexStr.Length % 4) != 0))
                                        {
                                            apsUtils.CustomMessageBox.Show("Field: " + el.label + " has invalid data!!!"
                                                , "Test Commander", MessageBoxButton.OK, MessageBoxImage.Hand);

                                            // This return stops the remaining writes. Elements
                                            // sent before this point have already gone to the
                                            // device, and the finally block still disconnects.
                                            return;
                                        }

                                        dataArray = AccyUtils.HexStringToByteArray(hexStr);
                                    }
                                    else
                                    {
                                        // Non-text elements are sent as a 4-byte UInt32 of
                                        // value[0]. A negative or too-large decimal makes the
                                        // explicit conversion throw OverflowException, which the
                                        // outer catch reports.
                                        dataArray = new byte[4];
                                        AccyUtils.writeUInt32(dataArray, 0, (uint)el.value[0]);
                                    }

                                    // The payload is laid out as the writecp byte, the UInt16
                                    // index at offset 1, the UInt16 data length at offset 3, and
                                    // the data from offset 5. A 4-byte value gives a 9-byte
                                    // payload and an 18-byte request. A null dataArray sends a
                                    // length of zero.
                                    byte[] acmpData = null;

                                    if (dataArray != null)
                                    {
                                        acmpData = new byte[5 + dataArray.Length];
                                        AccyUtils.writeByte(acmpData, 0, (byte)AccyUtils.TestCommands.Device_Common_Commands.writecp);

                                        AccyUtils.writeUInt16(acmpData, 1, el.index);
                                        AccyUtils.writeUInt16(acmpData, 3, (UInt16)dataArray.Length);
                                        AccyUtils.copyByteArr(acmpData, 5, dataArray, 0, dataArray.Length);
                                    }
                                    else
                                    {
                                        acmpData = new byte[5];
                                        AccyUtils.writeByte(acmpData, 0, (byte)AccyUtils.TestCommands.Device_Common_Commands.writecp);
                                        AccyUtils.writeUInt16(acmpData, 1, el.index);
                                        AccyUtils.writeUInt16(acmpData, 3, (UInt16)0);
                                    }

                                    byte[] acmp_req = new byte[9 + acmpData.Length];
                                    AccyUtils.ConstructACMPRequest(acmp_req, (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_test_mode_cmd,
                                                                               (byte)AccyUtils.TestCommands.Acmp_Definitions.acmp_request_command,
                                                                               (byte)configInfo[apsInfo.product].acmpVer,
                                                                               acmpData);

                                    apsInfo.cpWrite = false;
                                    // Each element is written and waited on separately. The loop stops at the
                                    // first element that is not acknowledged, so cpWrite stays false.
                                    writeCP(selNode, acmp_req);

                                    if (!apsInfo.cpWrite)
                                        break;
                                }
                            }
                        }                       

                        // The success message appears only when every write was acknowledged.
                        // Without it nothing is shown, and the finally block disconnects.
                        if (apsInfo.cpWrite)
                        {
                            // On success the port is closed before the dialog is shown. The
                            // finally block's connection check then decides whether anything is
                            // left to release.
                            currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                            AccyUtils.DisconnectRS232(ref currentDevice);

                            apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler
                                , "The configuration was written to the device successfully."				  
						        , "APS", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        }
                    }
                    else
                    {
                        // Connection failure: nothing was written, and the values copied into the
                        // codeplug elements above stay in place.
                        apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler
                            , "Unable to connect to device.  Please reconnect USB cable and try again."
                            , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                    }                 
                }
            }
            catch (Exception e)
            {
                Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + e.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
            finally
            {
                if ((currentDevice != null) && currentDevice.isDeviceConnected())
                {
                    currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                    AccyUtils.DisconnectRS232(ref currentDevice);
                }
            }
        }

        /// <summary>
        /// Sends one prepared codeplug write request and waits up to about five seconds, in 100 ms
        /// steps, for cpWrite to turn true. It gives no return value; callers inspect
        /// apsInfo.cpWrite afterwards. Products flagged with sendFactoryTest enter Atmel test mode
        /// first, before every request.
        /// </summary>
        private void writeCP(DeviceNode devNode, byte[] acmpReq)
        {
            if (configInfo[devNode.Product.ProductID].sendFactoryTest)
            {
                AccyUtils.EnterAtmelTestMode(currentDevice);
                Thread.Sleep(500);
            }                    

            apsInfo.cpWrite = false;

            AccyUtils.WriteAtmelCodeplug(currentDevice, acmpReq);
            Debug.WriteLine("TX: " + AccyUtils.ByteArrayToHexString(acmpReq));

            for (int i = 0; i < 50; i++)
            {
                Thread.Sleep(100);

                if (apsInfo.cpWrite)
                    break;
            }
        }

        /// <summary>
        /// After the user confirms the device is discoverable, runs two Bluetooth discovery passes
        /// and rebuilds the BLUETOOTH branch of the tree from the merged results. Cancel does
        /// nothing.
        /// </summary>
        private void discoverBTMain()
        {
            try
            {
                MessageBoxResult rc = MessageBoxResult.None;

                rc = apsUtils.CustomMessageBox.Show("Clear all pairing information on the device. " + Environment.NewLine + "Put the device in Discoverable mode and click OK when ready."
                    , "APS", MessageBoxButton.OKCancel, MessageBoxImage.Asterisk);

                if (rc == MessageBoxResult.OK)
                {
                    discoverBTMen.IsEnabled = false;

                    UpdateStatusBar("DISCOVERING NEW BLUETOOTH DEVICES...", System.Windows.Media.Brushes.Green);

                    // Dispatcher.Invoke is synchronous, so discovery runs on the dispatcher thread
                    // at Background priority, and this method returns only after it finishes.
                    this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                    {
                        btDeviceList.Clear();

                        if (ZaltaVex.BluetoothIsEnabled())
                        {
                            // The two DiscoverDevices calls use different flag sets. Devices from
                            // the second list are appended only if Contains does not already find
                            // them in the first.
                            btDeviceList = ZaltaVex.DiscoverDevices(true, true, false, false);
                            List<BluetoothDeviceInfo> unknownDevices = ZaltaVex.DiscoverDevices(false, false, false, true);

                            // The tree is rebuilt only when the second list is non-empty.
                            // Otherwise the "No new Bluetooth devices" message is shown even if
                            // the first list has entries.
                            if (unknownDevices.Count > 0)
                            {
                                foreach (BluetoothDeviceInfo item in unknownDevices)
                                {
                                    if (!btDeviceList.Contains(item))
                                        btDeviceList.Add(item);
                                }

                                TypeNode devices = null;

                                // Finds the existing BLUETOOTH type node, or creates one with that
                                // text and icon if it is missing.
                                foreach (TypeNode item in rootNode.Types)
                                {
                                    if (item.Text == "BLUETOOTH")
                                    {
                                        devices = item;
                                        break;
                                    }
                                }

                                if (devices == null)
                                {
                                    devices = new TypeNode();
                                    devices.Text = "BLUETOOTH";
                                    devices.IconPath = "Images\\bluetooth.png";
                                    rootNode.Types.Add(devices);

                                }

                                // Existing groups are cleared, so each discovery replaces the
                                // Bluetooth list rather than adding to it.
                                devices.Groups.Clear();

                                
                                for (int i = 0; i < btDeviceList.Count; i++)
                                {
                                    GroupNode node = new GroupNode();
                                    node.Parent = devices;
                                    // Each entry's text is the device name followed by its address
                                    // with colons in brackets. Parent and BtAddress are set so
                                    // that audioMain can recognize the node as Bluetooth and
                                    // connect to it.
                                    node.Text = btDeviceList[i].DeviceName + " [" + AccyUtils.MacWithColons(btDeviceList[i].DeviceAddress.ToString()) + "]";
                                    node.IconPath = "Images\\APX_7000.jpg";
                                    node.BtAddress = btDeviceList[i].DeviceAddress;
                                    devices.Groups.Add(node);
                                }
                            }
                            else
                            {
                                apsUtils.CustomMessageBox.Show("No new Bluetooth devices found.  Try again."
                                    , "APS", MessageBoxButton.OK, MessageBoxImage.Asterisk);

                                UpdateTreeView();
                            }
                        }
                        else
                        {
                            apsUtils.CustomMessageBox.Show("Bluetooth is disabled or unsupported on this PC." + Environment.NewLine + "Please enable Bluetooth and try again."
                                , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                        }

                        // These run after every branch inside the dispatched action, re-enabling
                        // discovery and clearing the status bar.
                        discoverBTMen.IsEnabled = true;
                        UpdateStatusBar("", null);
                    }));
                }
            }
            catch (Exception e)
            {
                Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + e.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
        }

        /// <summary>
        /// Returns the window to its idle state, unless an upgrade or log retrieval reports that it
        /// is still running; in that case it only warns. Resetting clears the right panel,
        /// re-enables the left tabs and Bluetooth discovery, refreshes the tree and menus, and
        /// disables Close.
        /// </summary>
        private void closeMain()
        {
            try
            {
                if ((!Upgrade.getOverallUpgradeStatus())
                 && (!RetrieveLog.getRetrieveLogStatus()))
                {
                    CleanUpRightPanel();

                    leftTabCtrl.IsEnabled = true;
                    discoverBTMen.IsEnabled = true;

                    UpdateTreeView();

                    ResetMenuToolBar();

                    closeMen.IsEnabled = false;
                }
                else
                {
                    apsUtils.CustomMessageBox.Show("Current operation is in progress!!!"
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }
            catch (Exception e)
            {
                Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + e.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
        }

        /// <summary>
        /// Reports whether the right tab control currently holds any tab. If FindName does not
        /// return a TabControl, the resulting exception is reported as error 1015 and the method
        /// returns false.
        /// </summary>
        public bool rightTabOpen()
        {
            bool rc = false;

            try
            {
                System.Windows.Controls.TabControl tabControlElement = this.FindName("rightTabCtrl") as System.Windows.Controls.TabControl;

                if (tabControlElement.Items.Count > 0)
                    rc = true;
            }
            catch (Exception e)
            {
                Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + e.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }

            return rc;
        }

        #region ***** - Context Menu *****
        /// <summary>
        /// Builds the seven context menu items and wires each one to its click handler; attaching
        /// them to a menu happens elsewhere. Each call replaces the fields with new items. "Upgrade
        /// All Devices" is wired to the group handler, miUpgradeGroup_Click.
        /// </summary>
        public void CreateContextMenuItems()
        {
            try
            {
                miUpgradeAll = new System.Windows.Controls.MenuItem();                
                miUpgradeAll.Header = "Upgrade All Devices";
                miUpgradeAll.Click += new System.Windows.RoutedEventHandler(miUpgradeGroup_Click);

                miUpgrade = new System.Windows.Controls.MenuItem();
                miUpgrade.Header = "Upgrade";
                miUpgrade.Click += new System.Windows.RoutedEventHandler(miUpgrade_Click);

                miRetrieveLog = new System.Windows.Controls.MenuItem();
                miRetrieveLog.Header = "Retrieve Log";
                miRetrieveLog.Click += new System.Windows.RoutedEventHandler(miRetrieveLog_Click);

                miIdentify = new System.Windows.Controls.MenuItem();
                miIdentify.Header = "Identify";
                miIdentify.Click += new System.Windows.RoutedEventHandler(miIdentify_Click);

                miInformation = new System.Windows.Controls.MenuItem();
                miInformation.Header = "Information";
                miInformation.Click += new System.Windows.RoutedEventHandler(miInformation_Click);

                miConfiguration = new System.Windows.Controls.MenuItem();
                miConfiguration.Header = "Configuration";
                miConfiguration.Click += new System.Windows.RoutedEventHandler(miConfiguration_Click);

                miAudio = new System.Windows.Controls.MenuItem();
                miAudio.Header = "Audio";
                miAudio.Click += new System.Windows.RoutedEventHandler(miAudio_Click);
            }
            catch (Exception e)
            {
                Debug.WriteLine(e.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + e.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + e.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
        }        
        
        /// <summary>
        /// The clicked item's Tag text is matched against the Text of every device under every type
        /// and group. The first match is upgraded and the search stops. A missing Tag throws, and
        /// the error is reported.
        /// </summary>
        void miUpgrade_Click(object sender, RoutedEventArgs e)
        {
            try
            {                
                string selText = ((System.Windows.Controls.MenuItem)e.Source).Tag.ToString();

                foreach (TypeNode type in rootNode.Types)
                {
                    foreach (GroupNode group in type.Groups)
                    {
                        foreach (DeviceNode device in group.Devices)
                        {
                            if (device.Text.Equals(selText))
                            {
                                upgradeDeviceMain(device);
                                return;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));                
            }
        }

        /// <summary>
        /// Unlike the upgrade handlers, this one uses the tree's current selection rather than the
        /// menu item's Tag.
        /// </summary>
        void miRetrieveLog_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                DeviceNode selNode = null;
                selNode = mainTrv.SelectedItem as DeviceNode;

                if (selNode != null)
                    retrieveLogMain(selNode);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
        }

        /// <summary>
        /// Passes straight through to identifyMain, with no exception handling of its own.
        /// </summary>
        void miIdentify_Click(object sender, RoutedEventArgs e)
        {
            identifyMain();
        }

        void miInformation_Click(object sender, RoutedEventArgs e)
        {
            informationMain();
        }

        /// <summary>
        /// configurationMain reads the tree selection again itself; this null check only keeps it
        /// from being called without a device node selected.
        /// </summary>
        void miConfiguration_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                DeviceNode selNode = null;
                selNode = mainTrv.SelectedItem as DeviceNode;

                if (selNode != null)
                {
                    configurationMain();
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
        }

        void miAudio_Click(object sender, RoutedEventArgs e)
        {
            audioMain();
        }

        /// <summary>
        /// Matches the clicked item's Tag against group Text across all types and upgrades the
        /// first match. Unlike the other Tag-based handler, it has no try/catch of its own.
        /// </summary>
        void miUpgradeGroup_Click(object sender, RoutedEventArgs e)
        {          
            string selText = ((System.Windows.Controls.MenuItem)e.Source).Tag.ToString();

            foreach (TypeNode type in rootNode.Types)
            {
                foreach (GroupNode group in type.Groups)
                {
                    if (group.Text.Equals(selText))
                    {
                        upgradeGroupMain(group);
                        return;
                    }
                }
            }
        }
        #endregion ***** - Context Menu *****

        /// <summary>
        /// Shares closeMain with the invalid-selection path in writeMain.
        /// </summary>
        private void menClose_Click(object sender, RoutedEventArgs e)
        {
            closeMain();
        }

        /// <summary>
        /// A selected group takes precedence and is upgraded as a whole. Otherwise a selected
        /// device node is upgraded, and any other selection does nothing.
        /// </summary>
        private void menUpgrade_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                GroupNode selGroup = mainTrv.SelectedItem as GroupNode;

                if (selGroup != null)
                {
                    upgradeGroupMain(selGroup);
                    return;
                }

                DeviceNode selNode = mainTrv.SelectedItem as DeviceNode;

                if (selNode != null)
                    upgradeDeviceMain(selNode);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message
                        , "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
            }
        }
    }
}
