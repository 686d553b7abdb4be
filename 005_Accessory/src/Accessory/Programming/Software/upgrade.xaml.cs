/*
 * Runs a firmware upgrade for a group of accessory devices from a WPF control. The refresh handler
 * fills the package combo from Main's package list, filtered by hardware revision when the product
 * is configured for it. Start runs upgradeProcess on a background delegate with the chosen package
 * name. That worker validates the package files, then for each device in GroupListBox runs the
 * stages the product's configInfo enables, in the fixed order nxpku84, qcc3095, atmel, dsp, csr,
 * and a failing stage marks that device with an error and moves on to the next device. Serial
 * replies pass through ReadUSBData and ProcessUSBData, which reach the worker only through the
 * shared fields transferComplete and deviceInfo; the worker clears these before a request and
 * polls them afterwards. Two System.Timers timers advance the progress bars and blink the status
 * bar until overallUpgraded is set, and each run overwrites testlog.txt in the install directory
 * with stage results.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Timers;
using Microsoft.Win32;
using System.ComponentModel;
using System.Windows.Threading;
using accyUtils;
using Timer = System.Timers.Timer;

// XCMP Libraries
using MotorolaSolutions.SubscriberTools.FZapIICommonLibrary;
using MotorolaSolutions.SubscriberTools.MainProcessor;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// Interaction logic for upgrade.xaml
    /// </summary>
    public partial class Upgrade : System.Windows.Controls.UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Status-bar text block assigned from outside this control. UpdateStatusBar writes to it
        /// through the dispatcher, and both the refresh handler and the status-bar timer call
        /// UpdateStatusBar. It must therefore be assigned before either of them runs, or the
        /// dispatched delegate fails on a null reference.
        /// </summary>
        public TextBlock sbControl;

        /// <summary>
        /// Static, so it is shared by every Upgrade instance. It is set when Start is pressed, and
        /// it is cleared when a run fails pre-flight, when the run ends, or when either timer sees
        /// overallUpgraded. getOverallUpgradeStatus exposes it to callers outside this control.
        /// </summary>
        static bool overallUpgrading = false;
        /// <summary>
        /// Marks the control as finished. Refresh sets it when there is nothing to install, and
        /// every end path of upgradeProcess sets it. Both timer handlers stop themselves on the
        /// first tick that sees it true. A refresh that finds usable packages resets it to false.
        /// </summary>
        bool overallUpgraded = false;
        /// <summary>
        /// Set only by cancelBtn_Click after the user confirms. upgradeProcess reads it at the top
        /// of each device iteration, so the device already in progress finishes normally and only
        /// the devices after it are skipped.
        /// </summary>
        bool cancelRemaining = false;
        /// <summary>
        /// Handshake flag between the serial reader and the worker thread. ProcessUSBData sets it
        /// on a payload starting with 193, or on a 253 payload whose status byte is accepted.
        /// upgradeProcess clears it just before each request, then polls it to detect the reply.
        /// </summary>
        bool transferComplete = false;

        /// <summary>
        /// Expected duration in milliseconds of all enabled stages for the current device. It is
        /// recomputed for each device and serves as the divisor when upgradeTimer_Elapsed turns
        /// elapsed time into a percentage.
        /// </summary>
        double totalUpgradeTime = 0;
        /// <summary>
        /// Milestone time in milliseconds that the worker assigns to the current device's
        /// TimeElapsed as each stage step completes. The bar therefore jumps to stage boundaries
        /// whatever the real duration was, while the timer adds its interval between milestones.
        /// </summary>
        ulong totalTimeElapsed = 0;

        /// <summary>
        /// Open serial link to the device being upgraded. ConnectRS232 and DisconnectRS232 take it
        /// by ref and replace it. ResetConnection also replaces it from the dispatcher thread while
        /// the worker waits.
        /// </summary>
        rs232.rs232Device upgradeDevice = null;

        private GroupNode productNode;
        /// <summary>
        /// Assigning a product raises PropertyChanged and then, through OnPropertyChanged, a
        /// simulated refresh click. The package list is therefore reloaded on every set, including
        /// when the same node is assigned again.
        /// </summary>
        public GroupNode ProductNode
        {
            get { return productNode; }
            set
            {
                productNode = value;
                OnPropertyChanged("ProductNode"); // Using name of property instead
            }
        }

        private string groupName;
        /// <summary>
        /// Bindable group label; the setter stores the value and raises PropertyChanged, with no
        /// other side effect.
        /// </summary>
        public string GroupName
        {
            get { return groupName; }
            set
            {
                groupName = value;
                OnPropertyChanged("GroupName"); // Using name of property instead
            }
        }

        private List<DeviceNode> devicelist;
        /// <summary>
        /// Devices of the group. refreshBtn_Click looks only at the first entry's hardware revision
        /// when filtering packages. The upgrade loop itself walks GroupListBox.Items, not this
        /// list.
        /// </summary>
        public List<DeviceNode> DeviceList
        {
            get { return devicelist; }
            set
            {
                devicelist = value;
                OnPropertyChanged("DeviceList"); // Using name of property instead
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises PropertyChanged for the given name and, only for ProductNode, also fires the
        /// Click routed event on refreshBtn. Any exception is caught and shown with its stack trace
        /// instead of reaching the property setter, including one thrown by a subscriber or by the
        /// refresh.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            try
            {
                if (PropertyChanged != null)
                {
                    PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
                }

                if (propertyName == "ProductNode")
                {
                    // RaiseEvent runs the Click handlers attached to refreshBtn synchronously on
                    // this thread, as a real press would. The ProductNode setter therefore does
                    // not return until those handlers have finished.
                    refreshBtn.RaiseEvent(new RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message +
                    System.Environment.NewLine +
                    System.Environment.NewLine +
                    "Stack Trace:" + System.Environment.NewLine +
                    ex.StackTrace);
            }
        }

        /// <summary>
        /// Tick counter for the blinking status text: even values show the message and odd values
        /// clear it.
        /// </summary>
        private int sbCounter = 0;

        /// <summary>
        /// Last payload captured by ProcessUSBData and shared with the worker thread. A 134 reply
        /// fills it with the reported bytes and a 193 reply with one byte, while packet types 1–9
        /// and 11–19 reset it to null. The worker nulls it before a request and waits for it to
        /// become non-null.
        /// </summary>
        private byte[] deviceInfo = null;

        /// <summary>
        /// Serial data handler attached to upgradeDevice around each exchange. It reads every byte
        /// the SerialPort sender currently holds in one call and passes them to ProcessUSBData.
        /// Each call parses only the bytes it was given, and nothing of a partial frame is kept for
        /// the next call. Errors are shown through the dispatcher as error 1015.
        /// </summary>
        private void ReadUSBData(object sender, EventArgs ea)
        {
            try
            {
                int bytesToRead = 0;
                int bytesRead = 0;
                byte[] rxBuffer = null;

                // When no bytes are available the event carries nothing to read, and the handler
                // returns without parsing.
                if ((bytesToRead = ((SerialPort)sender).BytesToRead) > 0)
                {
                    rxBuffer = new byte[bytesToRead];

                    bytesRead = ((SerialPort)sender).Read(rxBuffer, 0, bytesToRead);
                    if (rxBuffer != null)
                        ProcessUSBData(rxBuffer);
                }
            }
            catch (Exception ex)
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                    }));
            }
        }

        /// <summary>
        /// Scans one received chunk for frames. It rebuilds each frame into a contiguous buffer,
        /// verifies its CRC, and acts on it by updating transferComplete or deviceInfo. It never
        /// writes back to the port, so the worker sees the outcome only through those two fields.
        /// </summary>
        private void ProcessUSBData(byte[] rxBuffer)
        {
            try
            {
                byte rxByte = 0;
                byte packetType = 0;
                byte requestType = 0;
                ushort logicalChnl = 0;
                ushort fccId = 0;		// FCC Radio Id
                ushort dataLength = 0;
                ushort rxCRC = 65535;       // CRC set to max value initially
                ushort msgCRC = 0;

                int index = 0;
                int bytesToRead = 0;

                // The AccyUtils read helpers advance index and decrement bytesToRead. Once every
                // byte of the chunk has been consumed, the while loop ends.
                if ((bytesToRead = rxBuffer.Length) > 0)
                {
                    while (bytesToRead > 0)
                    {
                        // A frame is tried only where the peek succeeds (returns 0) and the byte
                        // is 248 or 251. Any other byte is dropped by the else branch, so scanning
                        // advances one byte at a time until a candidate is found.
                        if (AccyUtils.buffer_peek_u8(rxBuffer, ref index, ref bytesToRead, ref rxByte) == 0 && (rxByte == 248 || rxByte == 251))
                        {
                            // The 16-bit value read here must be 63488 for the candidate to be
                            // parsed. Otherwise continue resumes scanning from wherever the read
                            // left index, without rewinding.
                            AccyUtils.buffer_read_u16(rxBuffer, ref index, ref bytesToRead, ref logicalChnl);
                            if (logicalChnl != 63488)
                                continue;
                            // The remaining header fields are read in wire order: packet type,
                            // request type, a 16-bit id, and a 16-bit payload length.
                            AccyUtils.buffer_read_u8(rxBuffer, ref index, ref bytesToRead, ref packetType);
                            AccyUtils.buffer_read_u8(rxBuffer, ref index, ref bytesToRead, ref requestType);
                            AccyUtils.buffer_read_u16(rxBuffer, ref index, ref bytesToRead, ref fccId);

                            AccyUtils.buffer_read_u16(rxBuffer, ref index, ref bytesToRead, ref dataLength);

                            // The rebuilt frame is 8 header bytes, then the payload, then 2 CRC
                            // bytes. For dataLength 5 the buffer is 15 bytes long: header at 0–7,
                            // payload at 8–12 and CRC at 13–14.
                            byte[] buffer = new byte[10 + dataLength];

                            // 2 bytes for START_SYNC
                            AccyUtils.writeUInt16(buffer, 0, logicalChnl);
                            // 1 byte for lc_type
                            AccyUtils.writeByte(buffer, 2, packetType);
                            // 1 byte for opcode
                            AccyUtils.writeByte(buffer, 3, requestType);
                            // 2 bytes for RID
                            AccyUtils.writeUInt16(buffer, 4, fccId);
                            // 2 bytes for length
                            AccyUtils.writeUInt16(buffer, 6, dataLength);
                            // Read the remaining buffer
                            for (int i = 0; i < dataLength; i++)
                            {
                                // Payload bytes are copied one at a time from offset 8. This
                                // placement is why the switch below reads the payload's first
                                // bytes as buffer[8] and buffer[9].
                                AccyUtils.buffer_read_u8(rxBuffer, ref index, ref bytesToRead, ref rxByte);
                                AccyUtils.writeByte(buffer, i + 8, rxByte);
                            }

                            // 2 bytes for CRC
                            AccyUtils.buffer_read_u16(rxBuffer, ref index, ref bytesToRead, ref msgCRC);
                            // The received CRC is stored right after the payload so the buffer
                            // holds the whole frame. Only the bytes before it are fed to the check
                            // below.
                            AccyUtils.writeUInt16(buffer, dataLength + 8, msgCRC);

                            // Setup the CRC
                            rxCRC = 65535;
                            // The CRC is recomputed over header plus payload (dataLength + 8
                            // bytes), seeded with 65535, and must equal the value carried in the
                            // frame. On a mismatch the frame is dropped and scanning continues
                            // after it.
                            rxCRC = AccyUtils.CalculateCRC(buffer, dataLength + 8, rxCRC);
                            if (rxCRC != msgCRC)
                            {
                                continue;
                            }

                            // Only packet type 0 carries the replies the worker waits for. Within
                            // it, the first payload byte at buffer[8] selects the action.
                            switch (packetType)
                            {
                                case 0:
                                    {
                                        switch (buffer[8])
                                        {
                                            // A payload starting with 129 is accepted but changes
                                            // nothing.
                                            case 129:
                                                break;
                                            case 134:
                                                {
                                                    // Copies a length-prefixed block: buffer[14] gives
                                                    // the count and the data starts at index 15. With
                                                    // buffer[14] = 4, bytes 15–18 become deviceInfo. The
                                                    // multipleVersions path converts these bytes to hex
                                                    // and matches them against the package's checksums.
                                                    deviceInfo = new byte[buffer[14]];
                                                    System.Array.Copy(buffer, 15, deviceInfo, 0, buffer[14]);
                                                }
                                                break;
                                            case 193:
                                                {
                                                    // Sets both outputs: transferComplete for loops
                                                    // polling that flag, and a non-null deviceInfo for
                                                    // loops waiting on it. Index 2 holds the packet
                                                    // type, which is 0 in this branch, so deviceInfo
                                                    // becomes the single byte 0.
                                                    transferComplete = true;

                                                    deviceInfo = new byte[1];
                                                    System.Array.Copy(buffer, 2, deviceInfo, 0, 1);
                                                }
                                                break;
                                            case 253:
                                                // A 253 payload sets transferComplete only when its
                                                // status byte at buffer[9] is 0, 2, 3, 4, 5 or 6.
                                                // Any other status leaves the flag clear, and the
                                                // worker's wait for this reply then runs to its 5 s
                                                // timeout.
                                                if ((buffer[9] == 0) ||
                                                    (buffer[9] == 2) ||
                                                    (buffer[9] == 3) ||
                                                    (buffer[9] == 4) ||
                                                    (buffer[9] == 5) ||
                                                    (buffer[9] == 6))
                                                {
                                                    transferComplete = true;
                                                }
                                                break;
                                        }
                                    }
                                    break;
                                // Packet types 1–9 and 11–19 clear deviceInfo, so a worker waiting
                                // for it keeps waiting. Type 10 and any type above 19 fall through
                                // to default and change nothing.
                                case 1:
                                case 2:
                                case 3:
                                case 4:
                                case 5:
                                case 6:
                                case 7:
                                case 8:
                                case 9:
                                case 11:
                                case 12:
                                case 13:
                                case 14:
                                case 15:
                                case 16:
                                case 17:
                                case 18:
                                case 19:
                                    {
                                        deviceInfo = null;
                                    }
                                    break;
                                default:
                                    break;
                            }
                        }
                        else
                        {
                            // Discards one byte that cannot begin a frame, so the next pass of the
                            // loop looks at the following byte.
                            AccyUtils.buffer_read_u8(rxBuffer, ref index, ref bytesToRead, ref rxByte);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure whose trimmed message is exactly this text ends parsing of the chunk
                // silently. Any other exception is reported through the dispatcher.
                if (ex.Message.Trim() == "The device is not connected.")
                    return;

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                    }));
            }
        }

        /// <summary>
        /// Reports the static flag that is set for the duration of an upgrade run, so code outside
        /// this control can check whether one is in progress.
        /// </summary>
        public static bool getOverallUpgradeStatus()
        {
            return overallUpgrading;
        }

        public Upgrade()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Reloads the package choices for productNode. It clears the product's list, has Main
        /// search again, takes Main.upakList for the product id and refills fwVersionCbo. The
        /// result sets the control's mode: at least one usable package gives an enabled combo and a
        /// Start button, while none gives a disabled placeholder entry, a Close button and
        /// overallUpgraded set. productNode must be non-null; any exception is shown as error 1015.
        /// </summary>
        private void refreshBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // UpakList can be null before the first search. When it exists it is cleared in
                // place, so any holder of the old list also sees it empty before the new list from
                // Main replaces it.
                if (productNode.UpakList != null)
                {
                    productNode.UpakList.Clear();
                }

                // The search message is shown only while Main.SearchUpgradePackages runs and is
                // cleared right after. The null brush in the clearing call keeps the current
                // foreground colour.
                UpdateStatusBar("SEARCHING FOR UPGRADE PACKAGES", Brushes.Green);
                Main.SearchUpgradePackages();
                UpdateStatusBar("", null);
                // The indexer lookup by ProductID requires the product to have an entry in
                // Main.upakList. The list found there becomes the product's package list.
                productNode.UpakList = Main.upakList[productNode.ProductID];

                // The combo is rebuilt from scratch on every refresh, so no entry from an earlier
                // refresh, placeholder included, survives.
                fwVersionCbo.Items.Clear();
                if (productNode.UpakList != null && productNode.UpakList.Count > 0)
                {
                    foreach (PackageInfo packageData in productNode.UpakList)
                    {
                        // When the product's config sets hwRev, a package is offered only if its
                        // version has the same hardware revision as DeviceList[0]'s version. With
                        // DeviceList null, no hwRev package is added and the no-package branch
                        // below applies.
                        if (Main.configInfo[productNode.ProductID].hwRev)
                        {
                            if (DeviceList != null && Main.getHardwareRevision(DeviceList[0].Version) == Main.getHardwareRevision(packageData.version))
                            {
                                fwVersionCbo.Items.Add(packageData.upakName);
                            }
                        }
                        else
                        {
                            fwVersionCbo.Items.Add(packageData.upakName);
                        }
                    }

                    // Items can be empty here even though the product has packages, when the
                    // hardware-revision filter rejected every one of them.
                    if (fwVersionCbo.Items.Count > 0)
                    {
                        fwVersionCbo.SelectedIndex = 0;
                        fwVersionCbo.IsEnabled = true;

                        startBtn.Content = "Start";
                        startBtn.ToolTip = "Start upgrading device firmware";

                        // Clearing overallUpgraded reopens the control for a new run after an
                        // earlier refresh had switched it to Close mode.
                        overallUpgraded = false;
                    }
                    else
                    {
                        // The placeholder keeps the combo showing why nothing can be installed.
                        // Start is relabelled Close at the same time, so the placeholder text is
                        // never handed to upgradeProcess as a package name.
                        fwVersionCbo.Items.Add("No upgrade packages found");
                        fwVersionCbo.SelectedIndex = 0;
                        fwVersionCbo.IsEnabled = false;

                        startBtn.Content = "Close";
                        startBtn.ToolTip = "Close the current window";

                        cancelBtn.IsEnabled = false;

                        overallUpgraded = true;
                        // Main.EnableClose is called wherever the control ends in Close mode:
                        // here, in the branch below, and at every end path of upgradeProcess.
                        Main.EnableClose();
                    }
                }
                else
                {
                    if (!fwVersionCbo.Items.Contains("No upgrade packages found"))
                    {
                        fwVersionCbo.Items.Add("No upgrade packages found");
                        fwVersionCbo.SelectedIndex = 0;
                    }

                    // Same Close-mode state as the empty-filter branch above: combo disabled,
                    // Start becomes Close, cancel disabled, overallUpgraded set.
                    fwVersionCbo.IsEnabled = false;

                    startBtn.Content = "Close";
                    startBtn.ToolTip = "Close the current window";

                    cancelBtn.IsEnabled = false;

                    overallUpgraded = true;
                    Main.EnableClose();
                }
            }
            catch (Exception ex)
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                    }));
            }
        }

        /// <summary>
        /// One button serves two roles, chosen by its current Content text. "Start" launches the
        /// upgrade and any other text closes through Main.CloseAll. Refresh and upgradeProcess
        /// write that text, so a change to the label strings must be matched here.
        /// </summary>
        private void startBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (((System.Windows.Controls.Button)sender).Content.ToString() == "Start")
                {
                    // Start, package choice and refresh stay disabled for the whole run. The final
                    // dispatch in upgradeProcess re-enables only this button, relabelled Close.
                    startBtn.IsEnabled = false;
                    fwVersionCbo.IsEnabled = false;
                    refreshBtn.IsEnabled = false;

                    // Cancel only affects devices not yet started, so it is offered only when the
                    // group lists more than one device.
                    if (GroupListBox.Items.Count > 1)
                        cancelBtn.IsEnabled = true;

                    // Set before the worker starts, so getOverallUpgradeStatus reports true from
                    // this click onward.
                    overallUpgrading = true;

                    // BeginInvoke runs upgradeProcess on a thread-pool thread with the selected
                    // package name and no completion callback; the worker reports its own end
                    // through the dispatcher. The SelectedItem text is read here on the UI thread
                    // and must equal a package's upakName for the worker to find the package.
                    OneArgDelegate work = upgradeProcess;
                    work.BeginInvoke(fwVersionCbo.SelectedItem.ToString(), null, null);
                }
                else
                {
                    Main.CloseAll();
                }
            }
            catch (Exception ex)
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                    }));
            }
        }

        /// <summary>
        /// Asks for confirmation and, on Yes, sets cancelRemaining and disables the button. Nothing
        /// is interrupted directly, because the worker reads the flag only between devices.
        /// </summary>
        private void cancelBtn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                MessageBoxResult result = MessageBoxResult.None;
                // The main window from Main.MainHandler, cast to Window, is passed as owner, so
                // the question box stays modal to the application window.
                result = apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "A device is currently being upgraded.\nAre you sure you want to finish upgrading the current device \nand then cancel upgrading of the remaining devices?", "APS", MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (result == MessageBoxResult.Yes)
                {
                    cancelRemaining = true;
                    cancelBtn.IsEnabled = false;
                }
            }
            catch (Exception ex)
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                    }));
            }
        }

        /// <summary>
        /// Runs every 500 ms on a timer thread while a device is being flashed. Each tick adds the
        /// timer's interval to every listed device's TimeElapsed. For the device flagged as
        /// upgrading, it sets ProgressValue to TimeElapsed as a percentage of totalUpgradeTime. For
        /// example, atmel alone with atmelUpgradeTime 30000 gives 90000 ms, so at 45000 ms elapsed
        /// the bar shows 50.
        /// </summary>
        private void upgradeTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                foreach (DeviceNode device in GroupListBox.Items)
                {
                    device.TimeElapsed += (ulong)((Timer)sender).Interval;
                    if (device.IsDeviceUpgrading)
                    {
                        // TimeElapsed is ulong and totalUpgradeTime is double, so the division is
                        // done in floating point. The result is not capped here.
                        device.ProgressValue = (device.TimeElapsed / totalUpgradeTime) * 100;
                        device.ImagePath = "Images\\Hourglass.png";
                        device.StatusMessage = "The device is currently upgrading.  Please DO NOT interrupt or the device will become inoperable.";
                    }
                }

                // Once the worker sets overallUpgraded, the first tick that sees it stops this
                // timer, clears the static running flag and asks Main to refresh its tree view.
                if (overallUpgraded)
                {
                    ((Timer)sender).Stop();
                    overallUpgrading = false;

                    Main.UpdateTreeView();
                }
            }
            catch (Exception ex)
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                    }));
            }
        }

        /// <summary>
        /// Blinks the warning once a second: even sbCounter shows the green text and odd clears it.
        /// The worker starts this timer for each device but never stops it inside the device loop.
        /// Blinking therefore continues across devices until a tick sees overallUpgraded, then the
        /// timer stops itself and clears the text.
        /// </summary>
        private void statusBarTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                if (overallUpgraded)
                {
                    ((Timer)sender).Stop();
                    overallUpgrading = false;

                    UpdateStatusBar("", null);
                }
                else
                {
                    if (sbCounter % 2 == 0)
                        UpdateStatusBar("UPGRADING DEVICE...DO NOT CONNECT OR DISCONNECT ANY USB CABLES!!!", Brushes.Green);
                    else
                        UpdateStatusBar("", null);

                    // Wrapping at Int32.MaxValue keeps the counter non-negative: from
                    // Int32.MaxValue − 1, the next value is Int32.MaxValue % Int32.MaxValue, which
                    // is 0.
                    sbCounter = (sbCounter + 1) % Int32.MaxValue;
                }
            }
            catch (Exception ex)
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                    }));
            }
        }

        /// <summary>
        /// Polled every 250 ms during the csr stage. It looks for the top-level window with the
        /// given title, reads the text of each child window returned for it, and checks for the
        /// no-modules message. On a match it stops the timer and kills every process named
        /// DFUWizard.
        /// </summary>
        private static void csrDriverTimer_Elapsed(object sender)
        {
            IntPtr hParentWnd = IntPtr.Zero;
            List<IntPtr> allChildrenHandles = null;
            string windowText = string.Empty;
            try
            {
                hParentWnd = AccyUtils.FindWindow(null, "BlueCore Device Firmware Upgrade Wizard");
                // IntPtr.Zero means no such window was found, and the tick does nothing until the
                // next one.
                if (hParentWnd != IntPtr.Zero)
                {
                    allChildrenHandles = AccyUtils.GetAllChildrenWindowHandles(hParentWnd, 100);
                    for (int i = 0; i < allChildrenHandles.Count; i++)
                    {
                        windowText = AccyUtils.GetControlText(allChildrenHandles[i]);
                        // After a match the loop breaks, so the processes are killed only once for
                        // that tick.
                        if (windowText.Contains("No USB BlueCore modules could be found connected to your computer"))
                        {
                            ((Timer)sender).Stop();
                            Process[] procList = Process.GetProcessesByName("DFUWizard");
                            foreach (Process proc in procList)
                            {
                                proc.Kill();
                            }

                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The method is static, so it shows its own errors directly on the timer thread
                // instead of going through the dispatcher.
                apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Watcher used when the product sets csrManualReset. It reads the last child control under
        /// the wizard window's first child. When that text contains the run-time-mode message, it
        /// stops the timer, sets the device's IsDeviceUpgraded from this timer thread and kills the
        /// DFUWizard processes. The worker reads that flag afterwards to judge the csr stage.
        /// </summary>
        private static void csrManualResetTimer_Elapsed(object sender, DeviceNode device)
        {
            IntPtr hParentWnd = IntPtr.Zero;
            List<IntPtr> allChildrenHandles = null;
            string windowText = string.Empty;
            try
            {
                hParentWnd = AccyUtils.FindWindow(null, "BlueCore Device Firmware Upgrade Wizard");
                if (hParentWnd != IntPtr.Zero)
                {
                    allChildrenHandles = AccyUtils.GetAllChildrenWindowHandles(hParentWnd, 100);
                    // Both lookups are checked for null and for emptiness, so a tick that finds no
                    // controls simply waits for the next tick.
                    if (allChildrenHandles != null && allChildrenHandles.Count > 0)
                    {
                        List<IntPtr> grandChildrenHandles = AccyUtils.GetAllChildrenWindowHandles(allChildrenHandles[0], 100);
                        if (grandChildrenHandles != null && grandChildrenHandles.Count > 0)
                        {
                            // Only the text of the last control in that second-level list is
                            // examined.
                            windowText = AccyUtils.GetControlText(grandChildrenHandles[grandChildrenHandles.Count - 1]);
                            if (windowText.Contains("Attempting to return to run-time mode."))
                            {
                                ((Timer)sender).Stop();
                                device.IsDeviceUpgraded = true;
                                Process[] procList = Process.GetProcessesByName("DFUWizard");
                                foreach (Process proc in procList)
                                {
                                    proc.Kill();
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                apsUtils.CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Worker started by startBtn_Click. It first validates the request: a device must be
        /// listed; when atmel is set, the flash tool's registry entry and batchisp.exe must exist;
        /// every image the product needs must exist with the package's MD5, and with atmelExtTool
        /// must pass the hex check. It then runs the enabled stages for each device in
        /// GroupListBox, and a failing stage sets that device's error state before continue moves
        /// to the next device. Pre-flight failures and the normal end both switch Start to Close
        /// through the dispatcher.
        /// </summary>
        public void upgradeProcess(string fwVersion)
        {
            // Only the first listed device receives pre-flight error details. An empty list ends
            // the run at once.
            DeviceNode selectedDevice = null;
            if (GroupListBox.Items.Count > 0)
                selectedDevice = GroupListBox.Items[0] as DeviceNode;
            else
            {
                // Each pre-flight failure ends the same way on the UI thread: message box, Start
                // relabelled Close and enabled, cancel disabled, overallUpgraded set and
                // overallUpgrading cleared, then Main.EnableClose. The method returns before any
                // timer is created, so nothing else needs stopping.
                Dispatcher.Invoke(DispatcherPriority.Background, new Action
                (
                    delegate
                    {
                        apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "The selected device is not valid or no longer connected.\nPlease disconnect and reconnect the USB cable, \nselect the device to upgrade, and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                        startBtn.Content = "Close";
                        startBtn.ToolTip = "Close the current window";
                        startBtn.IsEnabled = true;

                        cancelBtn.IsEnabled = false;

                        overallUpgraded = true;
                        overallUpgrading = false;
                        Main.EnableClose();
                    }));
                return;
            }

            if (Main.configInfo[productNode.ProductID].atmel)
            {
                RegistryKey key = null;

                // Check all Atmel Path
                foreach (string FLIP_PATH in AppConstants.FLIP_PATHS)
                {
                    // Each registry key path in AppConstants.FLIP_PATHS is tried under
                    // HKEY_LOCAL_MACHINE in order, and the first one that opens is used. If none
                    // opens, key stays null and the run ends below.
                    key = Registry.LocalMachine.OpenSubKey(FLIP_PATH);
                    if (key != null)
                        break;
                }

                if (key == null)
                {
                    Dispatcher.Invoke(DispatcherPriority.Background, new Action
                    (
                        delegate
                        {
                            apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Atmel Flip is not installed. \nPlease rerun the installation to install Atmel Flip and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                            // The device's error number, icon and status are set inside the same
                            // dispatched delegate as the message box, so the list entry shows the
                            // failure too.
                            selectedDevice.ErrorNumber = (int)Errors.FLIP_NOT_INSTALLED;
                            selectedDevice.ImagePath = "Images\\Error.png";
                            selectedDevice.StatusMessage = "Error #" + selectedDevice.ErrorNumber.ToString() +
                            System.Environment.NewLine +
                            "Atmel Flip is not installed. \nPlease rerun the installation to install Atmel Flip and try again.";
                            startBtn.Content = "Close";
                            startBtn.ToolTip = "Close the current window";
                            startBtn.IsEnabled = true;

                            cancelBtn.IsEnabled = false;

                            overallUpgraded = true;
                            overallUpgrading = false;
                            Main.EnableClose();
                        }));
                    return;
                }

                // The tool path is the key's Path value followed by bin\batchisp.exe. A key whose
                // folder lacks that file fails exactly like a missing key.
                string toolPath = (string)key.GetValue("Path") + @"\bin\batchisp.exe";
                if (!File.Exists(toolPath))
                {
                    Dispatcher.Invoke(DispatcherPriority.Background, new Action
                    (
                        delegate
                        {
                            apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Atmel Flip is not installed. \nPlease rerun the installation to install Atmel Flip and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                            selectedDevice.ErrorNumber = (int)Errors.FLIP_NOT_INSTALLED;
                            selectedDevice.ImagePath = "Images\\Error.png";
                            selectedDevice.StatusMessage = "Error #" + selectedDevice.ErrorNumber.ToString() +
                            System.Environment.NewLine +
                            "Atmel Flip is not installed. \nPlease rerun the installation to install Atmel Flip and try again.";
                            startBtn.Content = "Close";
                            startBtn.ToolTip = "Close the current window";
                            startBtn.IsEnabled = true;

                            cancelBtn.IsEnabled = false;

                            overallUpgraded = true;
                            overallUpgrading = false;
                            Main.EnableClose();
                        }));
                    return;
                }
            }

            // Sets the process-wide working directory. From here on, any relative path used by
            // this worker or by any other thread resolves against the install directory.
            Environment.CurrentDirectory = AppConstants.DEFAULT_INSTALL_DIR;

            bool anyErrors = false;
            PackageInfo upakData = null;
            // Finds the package whose upakName equals the chosen combo text; the first match wins.
            foreach (PackageInfo packageData in productNode.UpakList)
            {
                if (fwVersion == packageData.upakName)
                {
                    upakData = packageData;
                    break;
                }
            }

            //Check Atmel
            if (Main.configInfo[productNode.ProductID].atmel && upakData.atmelInfo.Length != 0)
            {
                // Every atmel image named by the package must exist in the folder named after the
                // package, under the upgrade directory, and its MD5 must equal atmelFileChecksum.
                // The first bad file reports the error and stops the loop, and the anyErrors
                // return below skips everything else.
                foreach (var atmelFile in upakData.atmelInfo)
                {
                    string filePath = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + atmelFile.atmelFWName;

                    if (!File.Exists(filePath) ||
                        Main.RetrieveMD5HashFromFile(filePath) != atmelFile.atmelFileChecksum)
                    {
                        Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Selected upgrade package contains invalid files!!!\nPlease reinstall the upgrade package, restart the application, and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                        selectedDevice.ErrorNumber = (int)Errors.UPGRADE_PACKAGE_NOT_VALID;
                                                                        selectedDevice.StatusMessage = "Error #" + selectedDevice.ErrorNumber.ToString() +
                                                                        System.Environment.NewLine +
                                                                        "Selected upgrade package was not found!!!\nPlease reinstall the upgrade package, restart the application, and try again.";
                                                                        startBtn.Content = "Close";
                                                                        startBtn.ToolTip = "Close the current window";
                                                                        startBtn.IsEnabled = true;

                                                                        cancelBtn.IsEnabled = false;

                                                                        overallUpgraded = true;
                                                                        overallUpgrading = false;
                                                                        Main.EnableClose();
                                                                    }));

                        anyErrors = true;
                        break;
                    }
                }
            }

            if (anyErrors)
                return;

            if (Main.configInfo[productNode.ProductID].atmel && Main.configInfo[productNode.ProductID].atmelExtTool)
            {
                // With atmelExtTool the images also go through HexFileIsValid; each has already
                // passed the MD5 check above. The first invalid file ends the run the same way.
                foreach (var atmelFile in upakData.atmelInfo)
                {
                    string filePath = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + atmelFile.atmelFWName;

                    if (!AccyUtils.HexFileIsValid(filePath))
                    {
                        Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Firmware file is either corrupted or in the wrong format!!!\nPlease reinstall the upgrade package, restart the application, and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                        selectedDevice.ErrorNumber = (int)Errors.ATMEL_FIRMWARE_INVALID;
                                                                        selectedDevice.StatusMessage = "Error #" + selectedDevice.ErrorNumber.ToString() +
                                                                        System.Environment.NewLine +
                                                                        "Firmware file is either corrupted or in the wrong format!!!\nPlease reinstall the upgrade package, restart the application, and try again.";
                                                                        startBtn.Content = "Close";
                                                                        startBtn.ToolTip = "Close the current window";
                                                                        startBtn.IsEnabled = true;

                                                                        cancelBtn.IsEnabled = false;

                                                                        overallUpgraded = true;
                                                                        overallUpgrading = false;
                                                                        Main.EnableClose();
                                                                    }));

                        anyErrors = true;
                        break;
                    }
                }
            }

            if (anyErrors)
                return;

            //Check csr8510
            if (Main.configInfo[productNode.ProductID].csr && upakData.csrFWName != null &&
                (!File.Exists(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.csrFWName) ||
                 Main.RetrieveMD5HashFromFile(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.csrFWName) != upakData.csrChecksum))
            {
                // The csr, dsp, nxpku84 and qcc3095 checks form one else-if chain. Each applies
                // only when the product has that flag and the package names a file. A file fails
                // when it is missing or its MD5 differs. A condition that is false lets the next
                // check run, so the chain reports at most one failure and returns below.
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Selected upgrade package contains invalid files!!!\nPlease reinstall the upgrade package, restart the application, and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                        selectedDevice.ErrorNumber = (int)Errors.UPGRADE_PACKAGE_NOT_VALID;
                                                                        selectedDevice.StatusMessage = "Error #" + selectedDevice.ErrorNumber.ToString() +
                                                                        System.Environment.NewLine +
                                                                        "Selected upgrade package was not found!!!\nPlease reinstall the upgrade package, restart the application, and try again.";
                                                                        startBtn.Content = "Close";
                                                                        startBtn.ToolTip = "Close the current window";
                                                                        startBtn.IsEnabled = true;

                                                                        cancelBtn.IsEnabled = false;

                                                                        overallUpgraded = true;
                                                                        overallUpgrading = false;
                                                                        Main.EnableClose();
                                                                    }));

                anyErrors = true;
            }
            //Check DSP
            else if (Main.configInfo[productNode.ProductID].dsp && upakData.dspFWName != null &&
                (!File.Exists(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.dspFWName) || Main.RetrieveMD5HashFromFile(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.dspFWName) != upakData.dspChecksum))
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Selected upgrade package contains invalid files!!!\nPlease reinstall the upgrade package, restart the application, and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                        selectedDevice.ErrorNumber = (int)Errors.UPGRADE_PACKAGE_NOT_VALID;
                                                                        selectedDevice.StatusMessage = "Error #" + selectedDevice.ErrorNumber.ToString() +
                                                                        System.Environment.NewLine +
                                                                        "Selected upgrade package was not found!!!\nPlease reinstall the upgrade package, restart the application, and try again.";
                                                                        startBtn.Content = "Close";
                                                                        startBtn.ToolTip = "Close the current window";
                                                                        startBtn.IsEnabled = true;

                                                                        cancelBtn.IsEnabled = false;

                                                                        overallUpgraded = true;
                                                                        overallUpgrading = false;
                                                                        Main.EnableClose();
                                                                    }));

                anyErrors = true;
            }
            //Check Nxp
            else if (Main.configInfo[productNode.ProductID].nxpku84 && upakData.nxpku84FWName != null &&
                      (!File.Exists(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.nxpku84FWName) || Main.RetrieveMD5HashFromFile(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.nxpku84FWName) != upakData.nxpku84Checksum))
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Selected upgrade package contains invalid files!!!\nPlease reinstall the upgrade package, restart the application, and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                        startBtn.Content = "Close";
                                                                        startBtn.ToolTip = "Close the current window";
                                                                        startBtn.IsEnabled = true;

                                                                        cancelBtn.IsEnabled = false;

                                                                        overallUpgraded = true;
                                                                        overallUpgrading = false;
                                                                        Main.EnableClose();
                                                                    }));

                anyErrors = true;
            }
            //Check qcc3095
            else if (Main.configInfo[productNode.ProductID].qcc3095 && upakData.qcc3095FWName != null &&
                      (!File.Exists(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.qcc3095FWName) || Main.RetrieveMD5HashFromFile(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.qcc3095FWName) != upakData.qcc3095Checksum))
            {
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                    delegate
                                                                    {
                                                                        apsUtils.CustomMessageBox.Show((Window)Main.MainHandler.WPFHandler, "Selected upgrade package contains invalid files!!!\nPlease reinstall the upgrade package, restart the application, and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                                                                        selectedDevice.ErrorNumber = (int)Errors.UPGRADE_PACKAGE_NOT_VALID;
                                                                        selectedDevice.StatusMessage = "Error #" + selectedDevice.ErrorNumber.ToString() +
                                                                        System.Environment.NewLine +
                                                                        "Selected upgrade package was not found!!!\nPlease reinstall the upgrade package, restart the application, and try again.";
                                                                        startBtn.Content = "Close";
                                                                        startBtn.ToolTip = "Close the current window";
                                                                        startBtn.IsEnabled = true;

                                                                        cancelBtn.IsEnabled = false;

                                                                        overallUpgraded = true;
                                                                        overallUpgrading = false;
                                                                        Main.EnableClose();
                                                                    }));

                anyErrors = true;
            }

            // Reached only when no pre-flight check failed. From here on, failures are recorded
            // per device and do not end the run.
            if (anyErrors)
                return;

            // upgradeTimer drives the progress bars and statusBarTimer the blinking text. The two
            // 250 ms timers receive their handlers only inside the csr stage.
            Timer upgradeTimer = new Timer();
            upgradeTimer.Interval = 500;
            upgradeTimer.Elapsed += upgradeTimer_Elapsed;

            Timer statusBarTimer = new Timer();
            statusBarTimer.Interval = 1000;
            statusBarTimer.Elapsed += statusBarTimer_Elapsed;

            Timer csrDriverTimer = new Timer();
            csrDriverTimer.Interval = 250;

            Timer csrManualResetTimer = new Timer();
            csrManualResetTimer.Interval = 250;

            upgradeDevice = null;

            string upakImage = string.Empty;
            // timeKeeper is reused: most wait loops use it as a millisecond counter, and the csr
            // entry loop uses it as an attempt counter. i holds attempt counts tested after their
            // loops end, and k holds wait and index counts.
            int timeKeeper = 0;
            int k = 0, i = 0;

            // CreateText creates or overwrites testlog.txt in the install directory, so each run
            // starts a fresh log. Every write is followed by Flush, which keeps the file current
            // while the run is still going.
            FileInfo fileData = new FileInfo(AppConstants.DEFAULT_INSTALL_DIR + "\\testlog.txt");
            StreamWriter wtr = fileData.CreateText();

            // These loops are for testing the firmware upgrade repeatedly
            // To use, set "ki < maxNumOfTests" to a higher number for multiple iterations
            int maxNumOfTests = 1;

            for (int ki = 0; ki < maxNumOfTests; ki++)
            {
                wtr.WriteLine("Iteration: " + ki.ToString() + System.Environment.NewLine);
                wtr.Flush();

                // Devices are read from GroupListBox.Items on this worker thread. Each pass first
                // clears the device's two upgrade flags so they describe only this run.
                foreach (DeviceNode device in GroupListBox.Items)
                {
                    try
                    {
                        device.IsDeviceUpgrading = false;
                        device.IsDeviceUpgraded = false;

                        // Checked before any work on the device, so a cancel confirmed mid-device
                        // takes effect at the next device.
                        if (cancelRemaining)
                            break;

                        //Record the USB devices before connection
                        Dictionary<string, string> usbDeviceBefore = new Dictionary<string, string>();
                        // Snapshot of the supported USB devices. After a successful atmelExtTool
                        // flash it is compared with a new snapshot to find a device that came back
                        // on a different port.
                        AccyUtils.GetUSBDevicesList(Main.supDevicesDict, ref usbDeviceBefore);
                        Thread.Sleep(1000);

                        // A device must already be in CDC mode on its port to be upgraded at all.
                        // Otherwise it gets NOT_IN_CDC_MODE_INITIALLY and no stage runs.
                        if (AccyUtils.IsDeviceInAtmelCDCMode(Main.supDevicesDict, device.PortName))
                        {
                            upgradeDevice = null;
                            bool connected = false;
                            bool upgradeStatus = false;

                            // Elapsed time restarts at zero for each device, and both timers are
                            // started for it. upgradeTimer is stopped again on every failure path
                            // and on success.
                            totalTimeElapsed = 0;
                            device.TimeElapsed = 0;

                            upgradeTimer.Start();
                            statusBarTimer.Start();

                            device.IsDeviceUpgrading = true;

                            // Adds an estimate per enabled stage: 20000 ms to enter the mode, the
                            // configured flash time, and 40000 ms for the device to return, except
                            // dsp, which budgets 5000 ms to enter. A product with atmel
                            // (atmelUpgradeTime 30000) and dsp (dspUpgradeTime 10000) gives 90000
                            // + 55000 = 145000 ms.
                            totalUpgradeTime = 0;
                            if (Main.configInfo[productNode.ProductID].atmel)
                                totalUpgradeTime += 20000 + Main.configInfo[productNode.ProductID].atmelUpgradeTime + 40000;

                            if (Main.configInfo[productNode.ProductID].csr)
                                totalUpgradeTime += 20000 + Main.configInfo[productNode.ProductID].csrUpgradeTime + 40000;

                            if (Main.configInfo[productNode.ProductID].dsp)
                                totalUpgradeTime += 5000 + Main.configInfo[productNode.ProductID].dspUpgradeTime + 40000;

                            if (Main.configInfo[productNode.ProductID].nxpku84)
                                totalUpgradeTime += 20000 + Main.configInfo[productNode.ProductID].nxpku84UpgradeTime + 40000;

                            if (Main.configInfo[productNode.ProductID].qcc3095)
                                totalUpgradeTime += 20000 + Main.configInfo[productNode.ProductID].qcc3095UpgradeTime + 40000;

                            /* Begins NXP flashing */
                            if (Main.configInfo[productNode.ProductID].nxpku84)
                            {
                                // nxpku84 stage. It opens the serial link, sends the DFU-mode
                                // command and closes the link, then flashes through FZapProcessor
                                // with up to five attempts.
                                upgradeDevice = null;

                                // FlashRadio takes a queue of image paths; only the nxpku84 image
                                // is placed in it.
                                Queue<string> binPaths = new Queue<string>();

                                // The two-second pause follows the connect call whether or not the
                                // connection succeeded.
                                connected = AccyUtils.ConnectRS232(ref upgradeDevice, device.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
                                Thread.Sleep(2000);
                                if (connected)
                                {
                                    try
                                    {
                                        // Create data received event or handler
                                        upgradeDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                                        upakImage = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.nxpku84FWName;
                                        binPaths.Enqueue(upakImage);

                                        // The handler is removed before DisconnectRS232, so no
                                        // further replies are parsed while the link closes. The
                                        // loop below then waits for the device to appear in NXP
                                        // DFU mode.
                                        AccyUtils.EnterAtmelDFUMode(upgradeDevice);
                                        upgradeDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                                        Thread.Sleep(500);

                                        AccyUtils.DisconnectRS232(ref upgradeDevice);

                                        timeKeeper = 0;
                                        // Polls once a second for at most 20 s. If the mode is
                                        // seen on the third check, timeKeeper stays 2000 and the
                                        // loop exits. If it is never seen, the loop ends with
                                        // timeKeeper at exactly 20000.
                                        while (timeKeeper < 20000)
                                        {
                                            if (AccyUtils.IsDeviceInNxpDFUMode())
                                            {
                                                wtr.WriteLine("Device entered NXP DFU mode successfully: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                                wtr.Flush();

                                                break;
                                            }
                                            Thread.Sleep(1000);
                                            timeKeeper += 1000;
                                        }
                                        // The mode is checked once more besides the counter, so a
                                        // device that was seen in DFU mode but has left it by now
                                        // also fails the stage.
                                        if (!AccyUtils.IsDeviceInNxpDFUMode() || timeKeeper == 20000)
                                        {
                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.NOT_IN_NXP_KU84_DFU_MODE;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                            System.Environment.NewLine +
                                            "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                            wtr.WriteLine("Unable to enter NXP DFU: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();
                                            continue;
                                        }
                                        // The 20000 ms milestone matches the entry budget counted
                                        // in totalUpgradeTime.
                                        totalTimeElapsed += 20000;
                                        device.TimeElapsed = totalTimeElapsed;

                                        // Each attempt builds a new FZapProcessor for the port and
                                        // treats a FlashRadio result of 0 as success. On success
                                        // the flash time and the 40000 ms return budget are added
                                        // and ResetRadio is called. A failed attempt is retried
                                        // only while the device still reports DFU mode; otherwise
                                        // the loop ends early with IsDeviceUpgraded false.
                                        for (i = 0; i < 5; i++)
                                        {
                                            var productClass = new FZapProcessor(Platform.Max7_Unpatched, device.PortName, null, null);
                                            int usbStatus = productClass.FlashRadio(null, binPaths);
                                            Thread.Sleep(2000);
                                            if (usbStatus == 0)
                                            {
                                                totalTimeElapsed += (ulong)Main.configInfo[productNode.ProductID].nxpku84UpgradeTime;
                                                device.TimeElapsed = totalTimeElapsed;
                                                device.IsDeviceUpgraded = true;

                                                totalTimeElapsed += 40000;
                                                device.TimeElapsed = totalTimeElapsed;
                                                productClass.ResetRadio(null);

                                                if (device.IsDeviceUpgraded)
                                                    break;

                                                break;
                                            }
                                            else
                                            {
                                                if (AccyUtils.IsDeviceInNxpDFUMode())
                                                {
                                                    // Before a retry the worker waits 5 s and rewinds
                                                    // the milestone to 20000, so the bar restarts from
                                                    // the end of mode entry.
                                                    Thread.Sleep(5000);
                                                    totalTimeElapsed = 20000;
                                                    device.TimeElapsed = totalTimeElapsed;

                                                    wtr.WriteLine("NXP upgrade failed. Retry #" + (i + 1).ToString() + ": " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                                    wtr.Flush();
                                                }
                                                else
                                                    break;
                                            }
                                        }
                                        // i reaches 5 only when all five attempts failed while the
                                        // device stayed in DFU mode. An early stop after a failure
                                        // is caught by the IsDeviceUpgraded test.
                                        if (i == 5 || !device.IsDeviceUpgraded)
                                        {
                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.NXP_KU84_NOT_SUCCESSFULLY_UPGRADED;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                            System.Environment.NewLine +
                                            "The device failed to upgrade!!!\n" +
                                            "Please disconnect and reconnect the USB cable for this device and try again." +
                                            "If the device is not recognized by the APS, then it's unrecoverable and in need of repair.";
                                            wtr.WriteLine("NXP upgrade failed. Max retries attempted. Device is not upgradable: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();
                                            continue;
                                        }
                                    }
                                    catch (FZapExceptionClass ex)
                                    {
                                        // An FZapExceptionClass thrown inside this try is reported
                                        // with its own error code, and code 254 gets a fixed
                                        // licensing message. The break leaves the device loop
                                        // itself, so no later device in the list is attempted in
                                        // this pass.
                                        upgradeTimer.Stop();

                                        device.ImagePath = "Images\\Error.png";
                                        if (ex.ErrorCode == 254)
                                        {
                                            device.StatusMessage = "Error #" + ex.ErrorCode.ToString() +
                                                                   System.Environment.NewLine +
                                                                   "The device failed to upgrade!!!\nThe upgrade process is not licensed ";
                                        }
                                        else
                                        {
                                            device.StatusMessage = "Error #" + ex.ErrorCode.ToString() +
                                                                   System.Environment.NewLine +
                                                                   "The device failed to upgrade!!!\n" + ex.Message;
                                        }
                                        break;
                                    }
                                }
                                else
                                {
                                    // Connecting for the nxpku84 stage failed; the device gets
                                    // UNABLE_TO_CONNECT_FOR_NXP_KU84_UPGRADE and the loop moves
                                    // on.
                                    upgradeTimer.Stop();

                                    device.IsDeviceUpgrading = false;
                                    device.ImagePath = "Images\\Error.png";
                                    device.ErrorNumber = (int)Errors.UNABLE_TO_CONNECT_FOR_NXP_KU84_UPGRADE;
                                    device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                    System.Environment.NewLine +
                                    "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                    wtr.WriteLine("Unable to connect for NXP upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                    wtr.Flush();
                                    continue;
                                }
                            }
                            /* End NXP flashing */

                            /* Begin qcc3095 flashing */
                            if (Main.configInfo[productNode.ProductID].qcc3095)
                            {
                                // qcc3095 stage, flashed over HID rather than the serial link.
                                // IsDeviceUpgraded is cleared first, so a flag left by the nxpku84
                                // stage cannot count as success here.
                                device.IsDeviceUpgraded = false;
                                upakImage = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.qcc3095FWName;
                                ushort progress = 0;
                                ushort vendorId, productId, deviceIndex;

                                // The vendor and product ids for the HID connection are chosen by
                                // product id 36 or 35. Any other product connects with zeros for
                                // all three values.
                                if (productNode.ProductID == 36)
                                {
                                    vendorId = 3245;
                                    productId = 5393;
                                    deviceIndex = 0;
                                }
                                else if (productNode.ProductID == 35)
                                {
                                    vendorId = 3245;
                                    productId = 5392;
                                    deviceIndex = 0;
                                }
                                else
                                {
                                    vendorId = 0;
                                    productId = 0;
                                    deviceIndex = 0;
                                }

                                // Connects with usage 0xFF00 and receives a progress value through
                                // the out parameter. Both a nonzero result and a progress of 0
                                // count as a failed connection.
                                int result_connect = HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuConnect(rig_vid: vendorId,
                                                                   rig_pid: productId,
                                                                   rig_index: deviceIndex,
                                                                   rig_usage: 0xFF00,
                                                                   rig_progress: out progress);


                                if (result_connect != 0 || progress == 0)
                                {
                                    // hidDfuGetLastError returns a pointer to an ANSI string,
                                    // which Marshal.PtrToStringAnsi copies into a managed string
                                    // for the log.
                                    var errorMessage = Marshal.PtrToStringAnsi(HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetLastError());

                                    wtr.WriteLine("hidDfuConnect failed: " + errorMessage + " " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                    wtr.Flush();

                                    upgradeTimer.Stop();

                                    device.IsDeviceUpgrading = false;
                                    device.ImagePath = "Images\\Error.png";
                                    device.ErrorNumber = (int)Errors.QCC3095_HID_CONNECT_FAILED;
                                    device.StatusMessage = "Error #" + device.ErrorNumber.ToString() + System.Environment.NewLine + "Fail to connect for DFU.\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                    continue;
                                }

                                // Starts the upgrade with the image path. A nonzero return fails
                                // the stage, and the HID connection is closed before the loop
                                // moves to the next device.
                                var flashResult = HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuUpgradeBin(upakImage);
                                if (flashResult != 0)
                                {
                                    var errorMessage = Marshal.PtrToStringAnsi(HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetLastError());
                                    wtr.WriteLine("hidDfuUpgradeBin failed: " + errorMessage + " " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                    wtr.Flush();

                                    HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuDisconnect();

                                    upgradeTimer.Stop();

                                    device.IsDeviceUpgrading = false;
                                    device.ImagePath = "Images\\Error.png";
                                    device.ErrorNumber = (int)Errors.QCC3095_NOT_SUCCESSFULLY_UPGRADED;
                                    device.StatusMessage = "Error #" + device.ErrorNumber.ToString() + System.Environment.NewLine + "Fail to update.\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                    continue;
                                }

                                // The loop below polls hidDfuGetProgress every 100 ms until it
                                // reports 100. updateInterval counts the waited time, and the
                                // 1200000 ms limit allows at most 12000 polls, the 20 minutes
                                // named in the timeout log line.
                                var updateInterval = 0;
                                while (true)
                                {
                                    // Poll hidDfuGetProgress()
                                    byte rig_progress = HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetProgress();

                                    if (rig_progress == 100)
                                    {
                                        // Complete! Get result

                                        var flashStatus = HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetResult();

                                        // The connection is closed before the result is
                                        // interpreted, so HID is disconnected after success and
                                        // failure alike.
                                        HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuDisconnect();

                                        // Only a result of 0 marks the device upgraded, and only
                                        // then is the qcc3095 flash time added as a milestone.
                                        if (flashStatus == 0)
                                        {
                                            totalTimeElapsed += (ulong)Main.configInfo[productNode.ProductID].qcc3095UpgradeTime;
                                            device.TimeElapsed = totalTimeElapsed;
                                            device.IsDeviceUpgraded = true;

                                            wtr.WriteLine("QCC3095 firmware flashed successfully: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();
                                        }
                                        else
                                        {
                                            var errorMessage = Marshal.PtrToStringAnsi(HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetLastError());

                                            wtr.WriteLine("QCC3095 upgrade failed: " + errorMessage + " " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();

                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.QCC3095_NOT_SUCCESSFULLY_UPGRADED;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() + System.Environment.NewLine + "Fail to get update result.\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        Thread.Sleep(100);
                                        updateInterval += 100;

                                        // On timeout the connection is closed and IsDeviceUpgraded
                                        // stays false, so the check after the loop skips the
                                        // remaining stages for this device.
                                        if (updateInterval >= 1200000)
                                        {
                                            HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuDisconnect();

                                            wtr.WriteLine("QCC3095 progress polling timed out after 20 minutes: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();

                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.QCC3095_UPGRADE_TIMED_OUT;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() + System.Environment.NewLine + "Update timeout.\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                            break;
                                        }
                                    }
                                }

                                // Every failure inside this stage leaves IsDeviceUpgraded false,
                                // and this continue moves to the next device.
                                if (!device.IsDeviceUpgraded)
                                    continue;
                            }
                            /* End qcc3095 flashing */

                            /* Start atmel flashing */
                            if (Main.configInfo[productNode.ProductID].atmel)
                            {
                                // atmel stage. It connects over serial and hooks ReadUSBData,
                                // optionally enters factory test mode and picks the image. It then
                                // flashes either with the external tool (atmelExtTool) or with the
                                // in-process block protocol further below.
                                upgradeDevice = null;

                                connected = AccyUtils.ConnectRS232(ref upgradeDevice, device.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
                                Thread.Sleep(2000);
                                if (connected)
                                {
                                    // Create data received event or handler
                                    upgradeDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                                    // With sendFactoryTest the device is put into test mode first
                                    // and given 2 s before any further command.
                                    if (Main.configInfo[productNode.ProductID].sendFactoryTest)
                                    {
                                        // Enable factory test mode
                                        AccyUtils.EnterAtmelTestMode(upgradeDevice);
                                        Thread.Sleep(2000);
                                    }

                                    upakImage = string.Empty;
                                    // With multipleVersions the image depends on the firmware
                                    // already on the device. deviceInfo is cleared, a checksum
                                    // request using the product's csCommand is sent, and the reply
                                    // captured by ProcessUSBData chooses the image. Without
                                    // multipleVersions, the first atmelInfo entry's image is used.
                                    if (Main.configInfo[productNode.ProductID].multipleVersions)
                                    {
                                        deviceInfo = null;
                                        AccyUtils.GetDeviceFWChecksum(upgradeDevice, Main.configInfo[productNode.ProductID].csCommand);
                                        // Waits up to 200 × 10 ms, that is 2 s, for ProcessUSBData
                                        // to fill deviceInfo. With no reply, the device fails with
                                        // UNABLE_TO_DETERMINE_CHECKSUM.
                                        for (k = 0; k < 200; k++)
                                        {
                                            if (deviceInfo != null)
                                                break;

                                            Thread.Sleep(10);
                                        }
                                        if (deviceInfo == null)
                                        {
                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.UNABLE_TO_DETERMINE_CHECKSUM;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                            System.Environment.NewLine +
                                            "The device failed to upgrade!!!\nThe upgrade package is not supported for this device.\nPlease obtain a new upgrade package for this device and try again.";
                                            wtr.WriteLine("Unable to determine the checksum " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();

                                            // The handler is removed and the link closed before
                                            // continue, so the next device starts without this
                                            // device's subscription or open port.
                                            if (upgradeDevice != null)
                                            {
                                                // Remove data received event or handler
                                                upgradeDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);

                                                AccyUtils.DisconnectRS232(ref upgradeDevice);
                                                Thread.Sleep(1000);
                                            }

                                            continue;
                                        }
                                        // The reply bytes, as a hex string, are searched for
                                        // inside each entry's atmelFWChecksum text. Because this
                                        // is a substring test, an entry matches if its text
                                        // contains the device's value anywhere. The first matching
                                        // entry supplies the image, and no match fails the device.
                                        for (k = 0; k < upakData.atmelInfo.Length; k++)
                                        {
                                            if (upakData.atmelInfo[k].atmelFWChecksum.Contains(AccyUtils.ByteArrayToHexString(deviceInfo)))
                                            {
                                                upakImage = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.atmelInfo[k].atmelFWName;
                                                break;
                                            }
                                        }
                                        if (upakImage == string.Empty)
                                        {
                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.UNABLE_TO_DETERMINE_CHECKSUM;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                            System.Environment.NewLine +
                                            "The device failed to upgrade!!!\nThe upgrade package is not supported for this device.\nPlease obtain a new upgrade package for this device and try again.";
                                            wtr.WriteLine("Unable to determine the checksum " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();

                                            if (upgradeDevice != null)
                                            {
                                                // Remove data received event or handler
                                                upgradeDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);

                                                AccyUtils.DisconnectRS232(ref upgradeDevice);
                                                Thread.Sleep(1000);
                                            }

                                            continue;
                                        }
                                    }
                                    else
                                        upakImage = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.atmelInfo[0].atmelFWName;

                                    // External-tool path. It sends the DFU command, drops the
                                    // serial link and waits up to 20 s for the device to show up
                                    // in Atmel DFU mode, then runs UpgradeAtmel up to five times.
                                    if (Main.configInfo[productNode.ProductID].atmelExtTool)
                                    {
                                        AccyUtils.EnterAtmelDFUMode(upgradeDevice);
                                        // ReadUSBData is removed before the link closes, as in the
                                        // nxpku84 stage.
                                        upgradeDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                                        Thread.Sleep(500);

                                        AccyUtils.DisconnectRS232(ref upgradeDevice);

                                        timeKeeper = 0;
                                        while (timeKeeper < 20000)
                                        {
                                            // Same one-second polling for at most 20 s as the
                                            // nxpku84 mode wait, but checking
                                            // IsDeviceInAtmelDFUMode.
                                            if (AccyUtils.IsDeviceInAtmelDFUMode())
                                            {
                                                wtr.WriteLine("Device entered Atmel DFU mode successfully: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                                wtr.Flush();

                                                break;
                                            }
                                            Thread.Sleep(1000);
                                            timeKeeper += 1000;
                                        }
                                        if (!AccyUtils.IsDeviceInAtmelDFUMode() || timeKeeper == 20000)
                                        {
                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.NOT_IN_ATMEL_DFU_MODE;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                            System.Environment.NewLine +
                                            "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                            wtr.WriteLine("Unable to enter Atmel DFU: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();
                                            continue;
                                        }
                                        // Milestone for mode entry, matching the atmel entry
                                        // budget in totalUpgradeTime.
                                        totalTimeElapsed += 20000;
                                        device.TimeElapsed = totalTimeElapsed;

                                        for (i = 0; i < 5; i++)
                                        {
                                            // memSize comes from the device's own product entry,
                                            // while the flash time comes from productNode. Both
                                            // are read from the same configInfo table.
                                            upgradeStatus = AccyUtils.UpgradeAtmel(upakImage, Main.configInfo[device.Product.ProductID].memSize, Main.configInfo[productNode.ProductID].atmelUpgradeTime);
                                            Thread.Sleep(2000);
                                            if (upgradeStatus)
                                            {
                                                totalTimeElapsed += (ulong)Main.configInfo[productNode.ProductID].atmelUpgradeTime;
                                                device.TimeElapsed = totalTimeElapsed;

                                                // With atmelManualReset, a successful tool run
                                                // counts as upgraded at once, without waiting for
                                                // the device to return to CDC mode.
                                                if (Main.configInfo[productNode.ProductID].atmelManualReset)
                                                {
                                                    device.IsDeviceUpgraded = true;
                                                }
                                                else
                                                {
                                                    timeKeeper = 0;
                                                    // Otherwise success requires the device to reappear
                                                    // in CDC mode on the same port within 40 s, checked
                                                    // once a second.
                                                    while (timeKeeper < 40000)
                                                    {
                                                        if (AccyUtils.IsDeviceInAtmelCDCMode(Main.supDevicesDict, device.PortName))
                                                        {
                                                            device.IsDeviceUpgraded = true;
                                                            wtr.WriteLine("Atmel successfully upgraded: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine + System.Environment.NewLine);
                                                            wtr.Flush();
                                                            break;
                                                        }
                                                        Thread.Sleep(1000);
                                                        timeKeeper += 1000;
                                                    }
                                                }

                                                totalTimeElapsed += 40000;
                                                device.TimeElapsed = totalTimeElapsed;
                                                if (device.IsDeviceUpgraded)
                                                    break;

                                                // timeKeeper is 40000 only when the device did not
                                                // come back on its old port. If exactly one new USB
                                                // device appeared since the snapshot, it is treated
                                                // as this device: its entry in Main.deviceNumDict
                                                // moves from the old port name to the new key with
                                                // the device's Text, and the upgrade counts as
                                                // successful.
                                                if (timeKeeper == 40000)
                                                {
                                                    Dictionary<string, string> usbDeviceAfter = new Dictionary<string, string>();
                                                    AccyUtils.GetUSBDevicesList(Main.supDevicesDict, ref usbDeviceAfter);

                                                    List<string> newDevices = new List<string>();
                                                    CompareDevicesBeforeAndAfter(usbDeviceBefore, usbDeviceAfter, out newDevices);

                                                    // There is a new device tied with it, carry over the USB description to the new virtual COM port
                                                    if (newDevices.Count == 1)
                                                    {
                                                        // Removing the old key first, and adding the new one
                                                        // only when absent, leaves at most one entry for
                                                        // each of the two keys.
                                                        if (Main.deviceNumDict.ContainsKey(device.PortName))
                                                            Main.deviceNumDict.Remove(device.PortName);

                                                        if (!Main.deviceNumDict.ContainsKey(newDevices[0]))
                                                            Main.deviceNumDict.Add(newDevices[0], device.Text);

                                                        device.IsDeviceUpgraded = true;
                                                        wtr.WriteLine("Atmel successfully upgraded: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine + System.Environment.NewLine);
                                                        wtr.Flush();
                                                    }
                                                }
                                                // After a successful tool run the attempt loop ends
                                                // whatever the return-to-CDC outcome; the check
                                                // below then decides from IsDeviceUpgraded.
                                                break;
                                            }
                                            else
                                            {
                                                // A failed run kills any leftover batchisp
                                                // processes. The attempt is retried after 5 s only
                                                // if the device is still in DFU mode, with the
                                                // milestone rewound to 20000; otherwise the loop
                                                // ends.
                                                Process[] procList = Process.GetProcessesByName("batchisp");
                                                foreach (Process proc in procList)
                                                {
                                                    proc.Kill();
                                                }

                                                if (AccyUtils.IsDeviceInAtmelDFUMode())
                                                {
                                                    Thread.Sleep(5000);
                                                    totalTimeElapsed = 20000;
                                                    device.TimeElapsed = totalTimeElapsed;

                                                    wtr.WriteLine("Atmel upgrade failed. Retry #" + (i + 1).ToString() + ": " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                                    wtr.Flush();
                                                }
                                                else
                                                    break;
                                            }
                                        }
                                        // Reached when all five runs failed or the last run did
                                        // not bring the device back. Leftover batchisp processes
                                        // are killed again before the error is recorded.
                                        if (i == 5 || !device.IsDeviceUpgraded)
                                        {
                                            Process[] procList = Process.GetProcessesByName("batchisp");
                                            foreach (Process proc in procList)
                                            {
                                                proc.Kill();
                                            }

                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.ATMEL_NOT_SUCCESSFULLY_UPGRADED;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                            System.Environment.NewLine +
                                            "The device failed to upgrade!!!\n" +
                                            "Please disconnect and reconnect the USB cable for this device and try again." +
                                            "If the device is not recognized by the APS, then it's unrecoverable and in need of repair.";
                                            wtr.WriteLine("Atmel upgrade failed. Max retries attempted. Device is not upgradable: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        #region legacy
                                        // In-process path with up to five attempts. Each attempt
                                        // sends the DFU command and waits for a reply, then
                                        // announces a block with a request frame and streams the
                                        // file in 128-byte chunks. Each block is closed with a CRC
                                        // frame, and a completion frame ends the transfer. Every
                                        // request waits up to 5 s for ProcessUSBData to set
                                        // transferComplete.
                                        i = 0;
                                        bool sendMsgFailed = false;
                                        FileStream atmelFile = null;

                                        byte[] flashAddr = null;
                                        byte[] frameBuffer;
                                        int frameBufferIndex = 0;
                                        bool resetResult = false;

                                        // The code will retry the flash 4 times (for a total of 5) if the atmel flash fails
                                        while (i < 5)
                                        {
                                            // Both flags are reset at the top of every attempt, so
                                            // a retry is judged only by its own replies.
                                            sendMsgFailed = false;
                                            transferComplete = false;
                                            AccyUtils.EnterAtmelDFUMode(upgradeDevice);

                                            // This waits for 20 seconds checking every second if the device it sent the device into DFU mode
                                            Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                                                                delegate
                                                                                                {
                                                                                                    // This polling delegate runs on the dispatcher
                                                                                                    // thread and Invoke returns only when it has
                                                                                                    // finished. timeKeeper is therefore final when
                                                                                                    // tested below, and transferComplete here is the
                                                                                                    // flag ProcessUSBData sets.
                                                                                                    timeKeeper = 0;
                                                                                                    while (timeKeeper < 20000)
                                                                                                    {
                                                                                                        if (transferComplete)
                                                                                                        {
                                                                                                            wtr.WriteLine("Device entered Atmel DFU mode successfully: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                                                                                            wtr.Flush();

                                                                                                            break;
                                                                                                        }
                                                                                                        Thread.Sleep(1000);
                                                                                                        timeKeeper += 1000;
                                                                                                    }
                                                                                                }));
                                            // A timeout counts as a failed attempt. Before the
                                            // next one, ResetConnection reopens the serial link.
                                            // If it cannot, or this was the fifth attempt, the
                                            // loop ends with sendMsgFailed set.
                                            if (timeKeeper == 20000)
                                            {
                                                sendMsgFailed = true;
                                                i++;
                                                if (i < 5)
                                                {
                                                    resetResult = ResetConnection(device.PortName);
                                                    if (!resetResult)
                                                        break;
                                                    continue;
                                                }
                                                break;
                                            }

                                            // Assigned rather than added, so each attempt restarts
                                            // the bar at the end of mode entry.
                                            totalTimeElapsed = 20000;
                                            device.TimeElapsed = totalTimeElapsed;

                                            uint frameOffset = 0;
                                            // First request payload: bytes 253 and 3, then the
                                            // 32-bit offset at index 2 (0 here) and a 16-bit
                                            // length of 4096 at index 6.
                                            flashAddr = new byte[8];
                                            AccyUtils.writeByte(flashAddr, 0, 253);
                                            AccyUtils.writeByte(flashAddr, 1, 3);
                                            AccyUtils.writeUInt32(flashAddr, 2, frameOffset);
                                            AccyUtils.writeUInt16(flashAddr, 6, 4096);

                                            // Every frame buffer is nine bytes longer than its
                                            // payload, and ConstructACMPRequest fills it around
                                            // the payload.
                                            frameBuffer = new byte[9 + flashAddr.Length];
                                            AccyUtils.ConstructACMPRequest(frameBuffer, 0, 0, 0, flashAddr);

                                            transferComplete = false;
                                            upgradeDevice.writeData(frameBuffer);
                                            frameBufferIndex = 0;
                                            // Waits in 100 ms steps, at most 50 of them. The
                                            // counter ends at exactly 5000 only if no
                                            // acknowledgement arrived, which is what the test
                                            // below relies on.
                                            for (; frameBufferIndex < 5000; frameBufferIndex += 100)
                                            {
                                                if (transferComplete)
                                                {
                                                    transferComplete = false;
                                                    break;
                                                }

                                                Thread.Sleep(100);
                                            }
                                            if (frameBufferIndex == 5000)
                                            {
                                                sendMsgFailed = true;
                                                i++;
                                                if (i < 5)
                                                {
                                                    resetResult = ResetConnection(device.PortName);
                                                    if (!resetResult)
                                                        break;
                                                    continue;
                                                }
                                                break;
                                            }

                                            // The image is opened only after the first block
                                            // request was acknowledged. It is closed after the
                                            // chunk loop, and closed again in the failure path
                                            // below if the reference is still set.
                                            atmelFile = new FileStream(upakImage, FileMode.Open, FileAccess.Read);

                                            byte[] fileBytes = new byte[128];
                                            byte[] frameBytes;
                                            AccyUtils.BytesBuilder crcBytes = new AccyUtils.BytesBuilder();

                                            // The file length is cast to uint and each chunk count
                                            // to ushort. A block never holds more than 4096 bytes,
                                            // because every read is at most 128 bytes and a block
                                            // closes at 4096 or on a short read.
                                            uint totalBytesToBeTransfered = (uint)atmelFile.Length;
                                            uint bytesTransfered = 0;

                                            ushort bytesRead = 0;
                                            ushort bytesInBlock = 0;
                                            ushort crcValue = 0;
                                            byte percent = 0;

                                            // Reads up to 128 bytes at a time. Each chunk is
                                            // written as raw data at once and also kept in
                                            // crcBytes for the block's CRC.
                                            while ((bytesRead = (ushort)atmelFile.Read(fileBytes, 0, fileBytes.Length)) != 0)
                                            {
                                                frameBytes = new byte[bytesRead];
                                                System.Array.Copy(fileBytes, frameBytes, bytesRead);

                                                // Need to send over the USB
                                                upgradeDevice.writeData(frameBytes);

                                                bytesInBlock += bytesRead;
                                                bytesTransfered += bytesRead;

                                                crcBytes.Add(frameBytes);
                                                // A block closes at exactly 4096 bytes, on a chunk
                                                // shorter than 128 or once the whole file is sent.
                                                // For a 10000-byte file the blocks are 4096, 4096 and
                                                // 1808; the last closes on the final 16-byte chunk
                                                // (10000 - 78 × 128).
                                                if (bytesInBlock == 4096 || (bytesRead > 0 && bytesRead < 128) || bytesTransfered == totalBytesToBeTransfered)
                                                {
                                                    // The CRC covers the current block's bytes and is
                                                    // seeded with the previous block's CRC, starting
                                                    // from 0. It therefore runs across the whole file
                                                    // instead of restarting for each block.
                                                    crcValue = AccyUtils.CalculateCRC(crcBytes.GetBytes(), bytesInBlock, crcValue);

                                                    // Block-close payload: bytes 253 and 4 followed by
                                                    // the 16-bit CRC.
                                                    flashAddr = new byte[4];
                                                    AccyUtils.writeByte(flashAddr, 0, 253);
                                                    AccyUtils.writeByte(flashAddr, 1, 4);
                                                    AccyUtils.writeUInt16(flashAddr, 2, crcValue);

                                                    frameBuffer = new byte[9 + flashAddr.Length];
                                                    AccyUtils.ConstructACMPRequest(frameBuffer, 0, 0, 0, flashAddr);

                                                    transferComplete = false;
                                                    upgradeDevice.writeData(frameBuffer);
                                                    frameBufferIndex = 0;
                                                    for (; frameBufferIndex < 5000; frameBufferIndex += 100)
                                                    {
                                                        if (transferComplete)
                                                        {
                                                            transferComplete = false;
                                                            // Only an acknowledged block advances frameOffset
                                                            // and clears the block state. For a 10000-byte file
                                                            // the announced offsets are 0, 4096 and 8192.
                                                            frameOffset += bytesInBlock;
                                                            bytesInBlock = 0;
                                                            crcBytes.Clear();

                                                            break;
                                                        }

                                                        Thread.Sleep(100);
                                                    }
                                                    // An unacknowledged CRC frame closes the serial link
                                                    // here. The break leaves the chunk loop with
                                                    // sendMsgFailed set, and the retry logic runs after
                                                    // the file is closed.
                                                    if (frameBufferIndex == 5000)
                                                    {
                                                        AccyUtils.DisconnectRS232(ref upgradeDevice);
                                                        sendMsgFailed = true;
                                                        break;
                                                    }

                                                    // Announces the next block while data remains, with
                                                    // a length of 4096 or whatever is left. For 10000
                                                    // bytes, 5904 remain after the first block and 4096
                                                    // is announced; after the second, 1808 remain and
                                                    // 1808 is announced.
                                                    if (bytesTransfered < totalBytesToBeTransfered)
                                                    {
                                                        // Need to send over the USB
                                                        flashAddr = new byte[8];
                                                        AccyUtils.writeByte(flashAddr, 0, 253);
                                                        AccyUtils.writeByte(flashAddr, 1, 3);
                                                        AccyUtils.writeUInt32(flashAddr, 2, frameOffset);

                                                        if (totalBytesToBeTransfered - bytesTransfered >= 4096)
                                                            AccyUtils.writeUInt16(flashAddr, 6, 4096);
                                                        else
                                                            AccyUtils.writeUInt16(flashAddr, 6, (ushort)(totalBytesToBeTransfered - bytesTransfered));

                                                        frameBuffer = new byte[9 + flashAddr.Length];
                                                        AccyUtils.ConstructACMPRequest(frameBuffer, 0, 0, 0, flashAddr);

                                                        transferComplete = false;
                                                        upgradeDevice.writeData(frameBuffer);
                                                        frameBufferIndex = 0;
                                                        for (; frameBufferIndex < 5000; frameBufferIndex += 100)
                                                        {
                                                            if (transferComplete)
                                                            {
                                                                transferComplete = false;
                                                                break;
                                                            }

                                                            Thread.Sleep(100);
                                                        }
                                                        if (frameBufferIndex == 5000)
                                                        {
                                                            sendMsgFailed = true;
                                                            break;
                                                        }
                                                    }
                                                }

                                                percent = (byte)(((double)bytesTransfered / (double)totalBytesToBeTransfered) * 100);
                                                Thread.Sleep(5);
                                            }
                                            atmelFile.Close();

                                            // A failed transfer follows the same rule as a failed
                                            // mode entry: reset the connection and try again until
                                            // five attempts are used.
                                            if (sendMsgFailed)
                                            {
                                                i++;
                                                if (i < 5)
                                                {
                                                    resetResult = ResetConnection(device.PortName);
                                                    if (!resetResult)
                                                        break;
                                                    continue;
                                                }
                                                break;
                                            }

                                            // Send FLASH COMPLETE COMMAND - Perform check sum verification
                                            flashAddr = new byte[2];
                                            // Completion payload: bytes 253 and 2, sent once every
                                            // block has been acknowledged.
                                            AccyUtils.writeByte(flashAddr, 0, 253);
                                            AccyUtils.writeByte(flashAddr, 1, 2);

                                            frameBuffer = new byte[9 + flashAddr.Length];
                                            AccyUtils.ConstructACMPRequest(frameBuffer, 0, 0, 0, flashAddr);

                                            transferComplete = false;
                                            upgradeDevice.writeData(frameBuffer);
                                            frameBufferIndex = 0;
                                            for (; frameBufferIndex < 5000; frameBufferIndex += 100)
                                            {
                                                if (transferComplete)
                                                {
                                                    transferComplete = false;
                                                    break;
                                                }

                                                Thread.Sleep(100);
                                            }
                                            // On a timeout with attempts left, the loop retries.
                                            // After the fifth timeout, control falls through to
                                            // the break below with sendMsgFailed still set.
                                            if (frameBufferIndex == 5000)
                                            {
                                                sendMsgFailed = true;
                                                i++;
                                                if (i < 5)
                                                {
                                                    resetResult = ResetConnection(device.PortName);
                                                    if (!resetResult)
                                                        break;
                                                    continue;
                                                }
                                            }

                                            // A fully acknowledged transfer leaves the attempt
                                            // loop after this one pass.
                                            break;
                                        }

                                        // The flash time is added whether or not the transfer
                                        // succeeded; a failure is reported just below.
                                        totalTimeElapsed += (ulong)Main.configInfo[productNode.ProductID].atmelUpgradeTime;
                                        device.TimeElapsed = totalTimeElapsed;

                                        // Every attempt path that ended with sendMsgFailed set
                                        // lands here and fails the device with
                                        // ATMEL_NOT_SUCCESSFULLY_UPGRADED.
                                        if (sendMsgFailed)
                                        {
                                            if (atmelFile != null)
                                                atmelFile.Close();
                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.ATMEL_NOT_SUCCESSFULLY_UPGRADED;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                                      System.Environment.NewLine +
                                                      "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                            continue;
                                        }

                                        // After a good transfer the serial link is closed and
                                        // Main.currentDeviceReset is cleared, so only a change
                                        // made after this point ends the wait early. The wait
                                        // lasts up to 20 s, checked every 100 ms.
                                        AccyUtils.DisconnectRS232(ref upgradeDevice);
                                        Main.currentDeviceReset = false;
                                        timeKeeper = 0;
                                        for (; timeKeeper < 20000; timeKeeper += 100)
                                        {
                                            if (Main.currentDeviceReset)
                                            {
                                                break;
                                            }
                                            Thread.Sleep(100);
                                        }

                                        timeKeeper = 0;
                                        // The device then has 40 s to reappear in CDC mode on its
                                        // port. timeKeeper at exactly 40000 means it did not.
                                        while (timeKeeper < 40000)
                                        {
                                            if (AccyUtils.IsDeviceInAtmelCDCMode(Main.supDevicesDict, device.PortName))
                                            {
                                                device.IsDeviceUpgraded = true;
                                                wtr.WriteLine("Atmel successfully upgraded: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine + System.Environment.NewLine);
                                                wtr.Flush();
                                                break;
                                            }
                                            Thread.Sleep(1000);
                                            timeKeeper += 1000;
                                        }
                                        // The 40000 ms return budget is added whether or not the
                                        // device came back.
                                        totalTimeElapsed += 40000;
                                        device.TimeElapsed = totalTimeElapsed;

                                        if (timeKeeper == 40000)
                                        {
                                            upgradeTimer.Stop();

                                            device.IsDeviceUpgrading = false;
                                            device.ImagePath = "Images\\Error.png";
                                            device.ErrorNumber = (int)Errors.ATMEL_NOT_SUCCESSFULLY_UPGRADED;
                                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                                      System.Environment.NewLine +
                                                      "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                            wtr.WriteLine("Atmel failed to upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();
                                            continue;
                                        }
                                        #endregion
                                    }
                                }
                                else
                                {
                                    // Connecting for the atmel stage failed; the device gets
                                    // UNABLE_TO_CONNECT_FOR_ATMEL_UPGRADE and the loop moves on.
                                    upgradeTimer.Stop();

                                    device.IsDeviceUpgrading = false;
                                    device.ImagePath = "Images\\Error.png";
                                    device.ErrorNumber = (int)Errors.UNABLE_TO_CONNECT_FOR_ATMEL_UPGRADE;
                                    device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                    System.Environment.NewLine +
                                    "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                    wtr.WriteLine("Unable to connect for Atmel upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                    wtr.Flush();
                                    continue;
                                }
                            }
                            /* End Atmel flashing */

                            device.TimeElapsed = totalTimeElapsed;

                            /* Begin DSP flashing */
                            if (Main.configInfo[productNode.ProductID].dsp)
                            {
                                // dsp stage. It reconnects over serial, sends the dsp DFU command,
                                // then transfers the image with the same request, chunk, CRC and
                                // completion frames as the in-process atmel path, but makes only
                                // one attempt.
                                connected = AccyUtils.ConnectRS232(ref upgradeDevice, device.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
                                Thread.Sleep(2000);
                                if (connected)
                                {
                                    // Create data received event or handler
                                    upgradeDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                                    upakImage = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.dspFWName;
                                    if (upakImage == string.Empty)
                                    {
                                        upgradeTimer.Stop();

                                        device.IsDeviceUpgrading = false;
                                        device.ImagePath = "Images\\Error.png";
                                        device.ErrorNumber = (int)Errors.UNABLE_TO_DETERMINE_CHECKSUM;
                                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                        System.Environment.NewLine +
                                        "The device failed to upgrade!!!\nThe upgrade package is not supported for this device.\nPlease obtain a new upgrade package for this device and try again.";
                                        wtr.WriteLine("Unable to determine the checksum " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                        wtr.Flush();

                                        if (upgradeDevice != null)
                                        {
                                            // Remove data received event or handler
                                            upgradeDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);

                                            AccyUtils.DisconnectRS232(ref upgradeDevice);
                                            Thread.Sleep(1000);
                                        }

                                        continue;
                                    }

                                    // transferComplete is cleared before the command, so only its
                                    // reply ends the wait, which is polled once a second for up to
                                    // 5 s.
                                    transferComplete = false;
                                    AccyUtils.EnterDspDFUMode(upgradeDevice);

                                    timeKeeper = 0;
                                    while (timeKeeper < 5000)
                                    {
                                        if (transferComplete)
                                        {
                                            wtr.WriteLine("Device entered DSP DFU mode successfully: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();

                                            break;
                                        }
                                        Thread.Sleep(1000);
                                        timeKeeper += 1000;
                                    }
                                    if (timeKeeper == 5000)
                                    {
                                        upgradeTimer.Stop();

                                        device.IsDeviceUpgrading = false;
                                        device.ImagePath = "Images\\Error.png";
                                        device.ErrorNumber = (int)Errors.NOT_IN_DSP_DFU_MODE;
                                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                        System.Environment.NewLine +
                                        "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                        wtr.WriteLine("Unable to enter DSP DFU: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                        wtr.Flush();
                                        continue;
                                    }

                                    // The 5000 ms milestone matches the dsp entry budget in
                                    // totalUpgradeTime.
                                    totalTimeElapsed += 5000;
                                    device.TimeElapsed = totalTimeElapsed;

                                    uint frameOffset = 0;
                                    byte[] flashAddr = new byte[8];
                                    AccyUtils.writeByte(flashAddr, 0, 253);
                                    AccyUtils.writeByte(flashAddr, 1, 3);
                                    AccyUtils.writeUInt32(flashAddr, 2, frameOffset);
                                    AccyUtils.writeUInt16(flashAddr, 6, 4096);

                                    byte[] frameBuffer = new byte[9 + flashAddr.Length];
                                    // The opening request passes 4 as ConstructACMPRequest's
                                    // second argument; every later frame in this stage passes 0.
                                    AccyUtils.ConstructACMPRequest(frameBuffer, 4, 0, 0, flashAddr);

                                    transferComplete = false;
                                    upgradeDevice.writeData(frameBuffer);
                                    int k2 = 0;
                                    // k2 follows the same 50 × 100 ms acknowledgement wait as the
                                    // atmel frames and ends at 5000 only on a timeout.
                                    for (; k2 < 5000; k2 += 100)
                                    {
                                        if (transferComplete)
                                        {
                                            transferComplete = false;
                                            break;
                                        }

                                        Thread.Sleep(100);
                                    }
                                    if (k2 == 5000)
                                    {
                                        upgradeTimer.Stop();

                                        device.IsDeviceUpgrading = false;
                                        device.ImagePath = "Images\\Error.png";
                                        device.ErrorNumber = (int)Errors.DSP_NOT_SUCCESSFULLY_UPGRADED;
                                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                        System.Environment.NewLine +
                                        "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                        wtr.WriteLine("DSP failed to upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                        wtr.Flush();
                                        continue;
                                    }

                                    // The image is read in the same 128-byte chunks under the same
                                    // block rule, with variables local to this stage.
                                    FileStream atmelFile = new FileStream(upakImage, FileMode.Open, FileAccess.Read);

                                    byte[] fileBytes = new byte[128];
                                    byte[] frameBytes;
                                    AccyUtils.BytesBuilder crcBytes = new AccyUtils.BytesBuilder();

                                    uint totalBytesToBeTransfered = (uint)atmelFile.Length;
                                    uint bytesTransfered = 0;

                                    ushort bytesRead = 0;
                                    ushort bytesInBlock = 0;
                                    ushort crcValue = 0;
                                    byte percent = 0;
                                    Stopwatch st = new Stopwatch();
                                    // A break inside the chunk loop leaves only that loop, so this
                                    // flag carries a failure out to the continue that follows the
                                    // file close.
                                    bool needToBreak = false;

                                    while ((bytesRead = (ushort)atmelFile.Read(fileBytes, 0, fileBytes.Length)) != 0)
                                    {
                                        st.Start();
                                        frameBytes = new byte[bytesRead];
                                        System.Array.Copy(fileBytes, frameBytes, bytesRead);

                                        // Need to send over the USB
                                        upgradeDevice.writeData(frameBytes);

                                        bytesInBlock += bytesRead;
                                        bytesTransfered += bytesRead;

                                        crcBytes.Add(frameBytes);
                                        // Same block rule as the legacy Atmel transfer: close at
                                        // 4096 bytes, on a short chunk or once the whole file is
                                        // sent, wait for the CRC acknowledgement, then announce
                                        // the next block.
                                        if (bytesInBlock == 4096 || (bytesRead > 0 && bytesRead < 128) || bytesTransfered == totalBytesToBeTransfered)
                                        {
                                            crcValue = AccyUtils.CalculateCRC(crcBytes.GetBytes(), bytesInBlock, crcValue);

                                            flashAddr = new byte[4];
                                            AccyUtils.writeByte(flashAddr, 0, 253);
                                            AccyUtils.writeByte(flashAddr, 1, 4);
                                            AccyUtils.writeUInt16(flashAddr, 2, crcValue);

                                            frameBuffer = new byte[9 + flashAddr.Length];
                                            AccyUtils.ConstructACMPRequest(frameBuffer, 0, 0, 0, flashAddr);

                                            transferComplete = false;
                                            upgradeDevice.writeData(frameBuffer);
                                            k2 = 0;
                                            for (; k2 < 5000; k2 += 100)
                                            {
                                                if (transferComplete)
                                                {
                                                    transferComplete = false;
                                                    frameOffset += bytesInBlock;
                                                    bytesInBlock = 0;
                                                    crcBytes.Clear();

                                                    break;
                                                }

                                                Thread.Sleep(100);
                                            }
                                            // On a missing CRC acknowledgement the device is
                                            // marked failed here, before the loop ends.
                                            if (k2 == 5000)
                                            {
                                                needToBreak = true;
                                                atmelFile.Close();
                                                upgradeTimer.Stop();

                                                device.IsDeviceUpgrading = false;
                                                device.ImagePath = "Images\\Error.png";
                                                device.ErrorNumber = (int)Errors.DSP_NOT_SUCCESSFULLY_UPGRADED;
                                                device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                                System.Environment.NewLine +
                                                "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                                wtr.WriteLine("DSP failed to upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                                wtr.Flush();
                                                break;
                                            }

                                            // Next-block announcement with a length of 4096 or the
                                            // remainder, as in the atmel path.
                                            if (bytesTransfered < totalBytesToBeTransfered)
                                            {
                                                // Need to send over the USB
                                                flashAddr = new byte[8];
                                                AccyUtils.writeByte(flashAddr, 0, 253);
                                                AccyUtils.writeByte(flashAddr, 1, 3);
                                                AccyUtils.writeUInt32(flashAddr, 2, frameOffset);

                                                if (totalBytesToBeTransfered - bytesTransfered >= 4096)
                                                    AccyUtils.writeUInt16(flashAddr, 6, 4096);
                                                else
                                                    AccyUtils.writeUInt16(flashAddr, 6, (ushort)(totalBytesToBeTransfered - bytesTransfered));

                                                frameBuffer = new byte[9 + flashAddr.Length];
                                                AccyUtils.ConstructACMPRequest(frameBuffer, 0, 0, 0, flashAddr);
                                                transferComplete = false;

                                                upgradeDevice.writeData(frameBuffer);

                                                k2 = 0;
                                                for (; k2 < 5000; k2 += 100)
                                                {
                                                    if (transferComplete)
                                                    {
                                                        transferComplete = false;
                                                        break;
                                                    }

                                                    Thread.Sleep(100);
                                                }
                                                if (k2 == 5000)
                                                {
                                                    needToBreak = true;

                                                    upgradeTimer.Stop();

                                                    device.IsDeviceUpgrading = false;
                                                    device.ImagePath = "Images\\Error.png";
                                                    device.ErrorNumber = (int)Errors.DSP_NOT_SUCCESSFULLY_UPGRADED;
                                                    device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                                    System.Environment.NewLine +
                                                    "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                                    wtr.WriteLine("DSP failed to upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                                    wtr.Flush();
                                                    break;
                                                }
                                            }
                                        }

                                        percent = (byte)(((double)bytesTransfered / (double)totalBytesToBeTransfered) * 100);
                                        Thread.Sleep(5);
                                    }
                                    atmelFile.Close();

                                    // A failure already recorded inside the loop skips the
                                    // completion frame and moves to the next device.
                                    if (needToBreak)
                                        continue;

                                    // Send FLASH COMPLETE COMMAND - Perform check sum verification
                                    flashAddr = new byte[2];
                                    // Completion payload, as in the atmel path: bytes 253 and 2.
                                    AccyUtils.writeByte(flashAddr, 0, 253);
                                    AccyUtils.writeByte(flashAddr, 1, 2);

                                    frameBuffer = new byte[9 + flashAddr.Length];
                                    AccyUtils.ConstructACMPRequest(frameBuffer, 0, 0, 0, flashAddr);
                                    transferComplete = false;
                                    upgradeDevice.writeData(frameBuffer);
                                    k2 = 0;
                                    for (; k2 < 5000; k2 += 100)
                                    {
                                        if (transferComplete)
                                        {
                                            transferComplete = false;
                                            break;
                                        }

                                        Thread.Sleep(100);
                                    }
                                    if (k2 == 5000)
                                    {
                                        upgradeTimer.Stop();

                                        device.IsDeviceUpgrading = false;
                                        device.ImagePath = "Images\\Error.png";
                                        device.ErrorNumber = (int)Errors.DSP_NOT_SUCCESSFULLY_UPGRADED;
                                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                        System.Environment.NewLine +
                                        "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                        wtr.WriteLine("DSP failed to upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                        wtr.Flush();
                                        continue;
                                    }

                                    // The dsp flash time is added only after the completion frame
                                    // was acknowledged. The link is then closed, and the same
                                    // reset wait and 40 s CDC wait as the atmel path decide
                                    // success.
                                    totalTimeElapsed += (ulong)Main.configInfo[productNode.ProductID].dspUpgradeTime;
                                    device.TimeElapsed = totalTimeElapsed;
                                    AccyUtils.DisconnectRS232(ref upgradeDevice);

                                    Main.currentDeviceReset = false;

                                    timeKeeper = 0;
                                    for (; timeKeeper < 20000; timeKeeper += 100)
                                    {
                                        if (Main.currentDeviceReset)
                                        {
                                            break;
                                        }
                                        Thread.Sleep(100);
                                    }

                                    timeKeeper = 0;
                                    while (timeKeeper < 40000)
                                    {
                                        if (AccyUtils.IsDeviceInAtmelCDCMode(Main.supDevicesDict, device.PortName))
                                        {
                                            device.IsDeviceUpgraded = true;
                                            wtr.WriteLine("DSP successfully upgraded: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine + System.Environment.NewLine);
                                            wtr.Flush();
                                            break;
                                        }
                                        Thread.Sleep(1000);
                                        timeKeeper += 1000;
                                    }
                                    totalTimeElapsed += 40000;
                                    device.TimeElapsed = totalTimeElapsed;

                                    if (timeKeeper == 40000)
                                    {
                                        upgradeTimer.Stop();

                                        device.IsDeviceUpgrading = false;
                                        device.ImagePath = "Images\\Error.png";
                                        device.ErrorNumber = (int)Errors.DSP_NOT_SUCCESSFULLY_UPGRADED;
                                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                        System.Environment.NewLine +
                                        "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                        wtr.WriteLine("DSP failed to upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                        wtr.Flush();
                                        continue;
                                    }
                                }
                                else
                                {
                                    upgradeTimer.Stop();

                                    device.IsDeviceUpgrading = false;
                                    device.ImagePath = "Images\\Error.png";
                                    device.ErrorNumber = 1006;
                                    device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                    System.Environment.NewLine +
                                    "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                    wtr.WriteLine("Unable to connect for Atmel upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                    wtr.Flush();
                                    continue;
                                }
                            }
                            /* End DSP flashing */

                            /* Begin CSR flashing */
                            if (Main.configInfo[productNode.ProductID].csr)
                            {
                                // csr stage. IsDeviceUpgraded is cleared so flags left by earlier
                                // stages do not count here.
                                device.IsDeviceUpgraded = false;
                                connected = AccyUtils.ConnectRS232(ref upgradeDevice, device.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
                                Thread.Sleep(2000);
                                // Commands are sent only when the connect call reported success
                                // and left a non-null link.
                                if (connected && upgradeDevice != null)
                                {
                                    wtr.WriteLine("Device Connected: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                    wtr.Flush();

                                    // Create data received event or handler
                                    upgradeDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                                    // Sends the csr-mode command up to five times, 2 s apart,
                                    // stopping once ProcessUSBData sets deviceInfo. The stage
                                    // carries on after the loop whether or not a reply came,
                                    // because the next check looks for the mode itself.
                                    timeKeeper = 0;
                                    deviceInfo = null;
                                    while (timeKeeper < 5)
                                    {
                                        AccyUtils.EnterCSRMode(upgradeDevice);
                                        Thread.Sleep(2000);
                                        if (deviceInfo != null)
                                            break;

                                        timeKeeper++;
                                    }
                                    // The handler is detached and the link closed before the
                                    // device is looked for in csr mode.
                                    upgradeDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                                    AccyUtils.DisconnectRS232(ref upgradeDevice);

                                    timeKeeper = 0;
                                    while (timeKeeper < 20000)
                                    {
                                        // Same one-second polling for at most 20 s as the other
                                        // mode waits, checking IsDeviceInCSRMode.
                                        if (AccyUtils.IsDeviceInCSRMode())
                                        {
                                            wtr.WriteLine("Device entered CSR mode successfully: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();

                                            break;
                                        }
                                        Thread.Sleep(1000);
                                        timeKeeper += 1000;
                                    }
                                    // The 20000 ms milestone is added before the timeout test, so
                                    // it is counted even when the device then fails.
                                    totalTimeElapsed += 20000;
                                    device.TimeElapsed = totalTimeElapsed;

                                    if (timeKeeper == 20000)
                                    {
                                        upgradeTimer.Stop();

                                        device.IsDeviceUpgrading = false;
                                        device.ImagePath = "Images\\Error.png";
                                        device.ErrorNumber = (int)Errors.NOT_IN_CSR_MODE;
                                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                        System.Environment.NewLine +
                                        "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                        wtr.WriteLine("Unable to enter CSR mode: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                        wtr.Flush();
                                        continue;
                                    }

                                    upakImage = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + fwVersion + "\\" + upakData.csrFWName;
                                    // Up to five flashing attempts. Each starts the wizard watcher
                                    // and, with csrManualReset, the run-time-mode watcher, then
                                    // calls UpgradeCSR with the install directory, image and
                                    // expected time. On success the device must return to CDC mode
                                    // within 40 s; on failure leftover DFUWizard processes are
                                    // killed.
                                    for (i = 0; i < 5; i++)
                                    {
                                        csrDriverTimer.Elapsed += (timerSender, args) => csrDriverTimer_Elapsed(timerSender);
                                        csrDriverTimer.Start();
                                        if (Main.configInfo[productNode.ProductID].csrManualReset)
                                        {
                                            // The lambda captures device, so the watcher sets this
                                            // device's IsDeviceUpgraded from the timer thread.
                                            csrManualResetTimer.Elapsed += (timerSender, args) => csrManualResetTimer_Elapsed(timerSender, device);
                                            csrManualResetTimer.Start();
                                        }

                                        upgradeStatus = AccyUtils.UpgradeCSR(AppConstants.DEFAULT_INSTALL_DIR, upakImage, Main.configInfo[productNode.ProductID].csrUpgradeTime);
                                        if (upgradeStatus)
                                        {
                                            totalTimeElapsed += (ulong)Main.configInfo[productNode.ProductID].csrUpgradeTime;
                                            device.TimeElapsed = totalTimeElapsed;

                                            timeKeeper = 0;
                                            while (timeKeeper < 40000)
                                            {
                                                if (AccyUtils.IsDeviceInAtmelCDCMode(Main.supDevicesDict, device.PortName))
                                                {
                                                    device.IsDeviceUpgraded = true;
                                                    break;
                                                }
                                                Thread.Sleep(1000);
                                                timeKeeper += 1000;
                                            }
                                            totalTimeElapsed += 40000;
                                            device.TimeElapsed = totalTimeElapsed;

                                            // Only a set IsDeviceUpgraded ends the attempts
                                            // successfully here. Otherwise the csr-mode check
                                            // below decides whether to retry.
                                            if (device.IsDeviceUpgraded)
                                                break;
                                        }
                                        else
                                        {
                                            Process[] procList = Process.GetProcessesByName("DFUWizard");
                                            foreach (Process proc in procList)
                                            {
                                                proc.Kill();
                                            }
                                        }

                                        // A device still in csr mode gets another attempt, with
                                        // the milestone total advanced and the retry logged. A
                                        // device that has left the mode ends the attempts.
                                        if (AccyUtils.IsDeviceInCSRMode())
                                        {
                                            totalTimeElapsed += (ulong)(20000 + Main.configInfo[productNode.ProductID].atmelUpgradeTime + 40000 + 20000);
                                            device.TimeElapsed = totalTimeElapsed;

                                            wtr.WriteLine("CSR upgrade failed. Retry #" + (i + 1).ToString() + ": " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                            wtr.Flush();
                                        }
                                        else
                                            break;
                                    }
                                    // Watchers still enabled are stopped before the result is
                                    // judged. A watcher that called Stop itself is already
                                    // disabled.
                                    if (csrDriverTimer.Enabled)
                                    {
                                        csrDriverTimer.Stop();
                                        csrDriverTimer.Elapsed -= (timerSender, args) => csrDriverTimer_Elapsed(timerSender);
                                    }
                                    if (csrManualResetTimer.Enabled)
                                    {
                                        csrManualResetTimer.Stop();
                                        csrManualResetTimer.Elapsed -= (timerSender, args) => csrManualResetTimer_Elapsed(timerSender, device);
                                    }

                                    // All attempts used, or no successful return: leftover
                                    // DFUWizard processes are killed and the device fails with
                                    // CSR_NOT_SUCCESSFULLY_UPGRADED.
                                    if (i == 5 || !device.IsDeviceUpgraded)
                                    {
                                        Process[] procList = Process.GetProcessesByName("DFUWizard");
                                        foreach (Process proc in procList)
                                        {
                                            proc.Kill();
                                        }

                                        upgradeTimer.Stop();

                                        device.IsDeviceUpgrading = false;
                                        device.ImagePath = "Images\\Error.png";
                                        device.ErrorNumber = (int)Errors.CSR_NOT_SUCCESSFULLY_UPGRADED;
                                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                        System.Environment.NewLine +
                                        "The device failed to upgrade!!!\n" +
                                        "Please disconnect and reconnect the USB cable for this device and try again.";
                                        wtr.WriteLine("CSR upgrade failed and did not return to CDC mode or max retries attempted: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                        wtr.Flush();
                                        continue;
                                    }
                                }
                                else
                                {
                                    upgradeTimer.Stop();

                                    device.IsDeviceUpgrading = false;
                                    device.ImagePath = "Images\\Error.png";
                                    device.ErrorNumber = (int)Errors.UNABLE_TO_CONNECT_FOR_CSR_UPGRADE;
                                    device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                    System.Environment.NewLine +
                                    "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                                    wtr.WriteLine("Unable to connect for CSR upgrade: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                                    wtr.Flush();
                                    continue;
                                }
                            }
                            /* End CSR flashing */

                            upgradeTimer.Stop();

                            // Reached only when no enabled stage took a continue. The device is
                            // marked done with full progress and the check-mark image.
                            device.IsDeviceUpgrading = false;
                            device.IsDeviceUpgraded = true;
                            device.ProgressValue = 100;
                            device.ImagePath = "Images\\CheckMark.png";

                            // Products with csrManualReset get an extra instruction to replug the
                            // cable; IsDeviceUpgraded was set just above.
                            if (Main.configInfo[productNode.ProductID].csrManualReset && device.IsDeviceUpgraded)
                                device.StatusMessage = "The device has been upgraded successfully." +
                                                      System.Environment.NewLine +
                                                      "Disconnect and reconnect the USB cable to reset the device";
                            else
                                device.StatusMessage = "The device has been upgraded successfully.";
                        }
                        else
                        {
                            // The device was not in CDC mode when its turn came, so no stage was
                            // attempted.
                            upgradeTimer.Stop();

                            device.ImagePath = "Images\\Error.png";
                            device.ErrorNumber = (int)Errors.NOT_IN_CDC_MODE_INITIALLY;
                            device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                            System.Environment.NewLine +
                            "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                            wtr.WriteLine("Device is not in CDC mode initially: " + DateTime.Now.ToString("hh:mm:ss_MMddyyyy") + System.Environment.NewLine);
                            wtr.Flush();
                            continue;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any other exception from a stage fails only this device, and the loop
                        // moves on to the next one.
                        upgradeTimer.Stop();

                        device.ImagePath = "Images\\Error.png";
                        device.ErrorNumber = (int)Errors.EXCEPTION;
                        device.StatusMessage = "Error #" + device.ErrorNumber.ToString() +
                                          System.Environment.NewLine +
                                          "The device failed to upgrade!!!\nPlease disconnect and reconnect the USB cable for this device and try again.\n" +
                                          ex.Message;
                    }
                }
            }
            // After the last device the log is closed and the UI switches to Close mode. Setting
            // overallUpgraded makes statusBarTimer, still running, stop itself and clear the
            // status bar on its next tick.
            wtr.Close();

            Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                        delegate
                                                        {
                                                            startBtn.Content = "Close";
                                                            startBtn.ToolTip = "Close the current window";
                                                            startBtn.IsEnabled = true;

                                                            cancelBtn.IsEnabled = false;

                                                            overallUpgraded = true;
                                                            overallUpgrading = false;
                                                            Main.EnableClose();
                                                        }));
        }

        /// <summary>
        /// Reopens the serial link to portName after a failed in-process atmel step. The delegate
        /// runs on the dispatcher thread and Invoke waits for it. It pauses 15 s, then tries up to
        /// ten times, 2 s apart, to disconnect and reconnect; on the first success it reattaches
        /// ReadUSBData and sends the test-mode command. The result says whether a connection was
        /// made, and any exception gives false.
        /// </summary>
        private bool ResetConnection(string portName)
        {
            try
            {
                bool connected = false;

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                        delegate
                                                        {
                                                            Thread.Sleep(15000);
                                                            int retryCount = 10;
                                                            for (int i = 0; i < retryCount; i++)
                                                            {
                                                                AccyUtils.DisconnectRS232(ref upgradeDevice);

                                                                connected = AccyUtils.ConnectRS232(ref upgradeDevice, portName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);

                                                                if (connected)
                                                                {
                                                                    // Create data received event or handler
                                                                    upgradeDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);
                                                                    AccyUtils.EnterAtmelTestMode(upgradeDevice);

                                                                    // Returns from the delegate only. The captured
                                                                    // connected variable carries the outcome back to the
                                                                    // method's return below.
                                                                    return;
                                                                }

                                                                Thread.Sleep(2000);
                                                            }
                                                        }));

                return connected;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Moves a status-bar change onto the dispatcher thread, so timer and worker threads can
        /// call it. A null colour leaves the foreground unchanged and sets only the text.
        /// </summary>
        private void UpdateStatusBar(string text, SolidColorBrush color)
        {
            Dispatcher.Invoke(DispatcherPriority.Background, new Action(
                                                        delegate
                                                        {
                                                            if (color != null)
                                                                sbControl.Foreground = color;

                                                            sbControl.Text = text;
                                                        }));
        }

        /// <summary>
        /// Lists the keys present after but not before. If either dictionary is null, or there are
        /// fewer entries after than before, the list is empty. Keys that disappeared are ignored.
        /// Before {COM3} and after {COM3, COM5} yields [COM5].
        /// </summary>
        private void CompareDevicesBeforeAndAfter(Dictionary<string, string> beforeDict, Dictionary<string, string> afterDict, out List<string> newDevices)
        {
            newDevices = new List<string>();

            if (beforeDict == null || afterDict == null || afterDict.Count < beforeDict.Count)
                return;

            foreach (KeyValuePair<string, string> deviceAfter in afterDict)
            {
                if (!beforeDict.ContainsKey(deviceAfter.Key))
                {
                    newDevices.Add(deviceAfter.Key);
                }
            }
        }
        /// <summary>
        /// Matches upgradeProcess's signature, so startBtn_Click can start it with BeginInvoke.
        /// </summary>
        private delegate void OneArgDelegate(string str);
    }
}
