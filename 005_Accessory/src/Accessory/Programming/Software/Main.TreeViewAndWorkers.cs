/*
 * Manages the main window's navigation side. It collapses and restores the navigation panel,
 * flashes the status bar, and fits the context menu and toolbar to the selected tree node. It also
 * rebuilds the device tree from USB serial ports and discovered Bluetooth devices. The tree has
 * four node classes: a root named after the machine, type nodes ("USB", "BLUETOOTH"), group nodes
 * per product or Bluetooth device, and device nodes per serial port; the selection and right-click
 * handlers branch on which class was hit. BackgroundWorker completion handlers toggle controls.
 * The identify and information workers use the shared currentDevice connection off the UI thread,
 * show dialogs through the Dispatcher, set statusBarTimerStop to end the flashing, and then
 * refresh the tree and re-enable controls.
 */
using Microsoft.Win32;
using PSFramework;
using rs232;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO.Ports;
using System.Linq;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;
using InTheHand.Net;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Bluetooth.Factory;
using InTheHand.Net.Sockets;
using accyUtils;
using zaltaVex;
using static accyUtils.AccyUtils;
using System.Collections;
using FZapIICommonLibrary;
using apsUtils;


namespace Accessory.Programming.Software
{
    /// <summary>
    /// Interaction logic for Main.xaml
    /// </summary>
    public partial class Main : Window
    {
        #region context menu event handlers
        /// <summary>
        /// Closes the tab that raised the routed event by removing it from its parent TabControl.
        /// args.Source must be the TabItem itself, so any other source element, or a tab not hosted
        /// directly in a TabControl, leaves everything unchanged.
        /// </summary>
        private void CloseTab(object source, RoutedEventArgs args)
        {
            try
            {
                TabItem tabItem = args.Source as TabItem;
                if (tabItem != null)
                {
                    TabControl tabControl = tabItem.Parent as TabControl;
                    if (tabControl != null)
                        tabControl.Items.Remove(tabItem);
                }
            }
            catch (Exception ex)
            {
                // Every handler in this file reports errors the same way: message and stack trace
                // go to the debug output, then the user sees the message in a box.
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                // The box is shown through the window's Dispatcher at Background priority, so it
                // appears on the UI thread even when the handler runs on a worker thread.
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// On collapse the navigation column is set to a fixed 25 device-independent units, since
        /// the string converter yields a pixel GridLength, and the header now offers to show the
        /// panel again.
        /// </summary>
        private void expanderCollapsed(object sender, RoutedEventArgs e)
        {
            try
            {
                this.sideExpander.Header = "Show Navigation Panel";
                GridLengthConverter gridLengthConverter = new GridLengthConverter();
                this.mainGrd.ColumnDefinitions[0].Width = (GridLength)gridLengthConverter.ConvertFromString("25");
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// On expand the column gets a 0.25 star weight, so its width is 0.25 in proportion to the
        /// star weights of the other grid columns, and the header offers to hide the panel.
        /// </summary>
        private void expanderExpanded(object sender, RoutedEventArgs e)
        {
            try
            {
                this.sideExpander.Header = "Hide Navigation Panel";
                GridLengthConverter gridLengthConverter = new GridLengthConverter();
                this.mainGrd.ColumnDefinitions[0].Width = new GridLength(0.25, GridUnitType.Star);
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Callback method for the statusBarTimer event that flashes
        /// the statusBar display.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void statusBarTimer_Tick(object sender, EventArgs e)
        {
            // Each tick toggles the status bar between the timer's Tag text and an empty bar, so
            // the message blinks at the timer's interval until statusBarTimerStop is set.
            try
            {
                // statusBarTimerStop is the only way the flashing ends; the identify and
                // information workers below set it when their device operation finishes or fails,
                // and the next tick stops the timer and clears the bar.
                if (this.statusBarTimerStop)
                {
                    ((DispatcherTimer)sender).Stop();
                    this.UpdateStatusBar("", null);
                }
                else
                {
                    // Even counts show the text and odd counts blank it; counts 0, 1, 2 give
                    // shown, blank, shown.
                    if (sbCounter % 2 == 0)
                    {
                        // The Tag must hold a string, as it is cast directly to one for the status
                        // text.
                        this.UpdateStatusBar((string)((DispatcherTimer)sender).Tag, Brushes.Green);
                    }
                    else
                    {
                        this.UpdateStatusBar("", null);
                    }
                }

                // The counter stays in 0 to Int32.MaxValue - 1: from Int32.MaxValue - 1 the
                // increment gives Int32.MaxValue, which the modulus turns back into 0.
                sbCounter = ++sbCounter % Int32.MaxValue;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Builds the context menu for the node under the cursor. The clicked item is hit-tested
        /// and selected first, so the menu items and the toolbar state set by the selection handler
        /// both refer to the same node.
        /// </summary>
        private void treeView_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // Only the right button builds a menu; any other button leaves the menu as it was.
                if (e.ChangedButton != MouseButton.Right)
                    return;

                TreeView treeView = sender as TreeView;

                // Get the mouse position relative to the treeview and get the actual dependency object
                // at that location...
                System.Windows.Point point = e.GetPosition(treeView);
                // InputHitTest returns the innermost element under the point, such as part of an
                // item's header, and GetDependencyObjectFromVisualTree is then asked for the
                // TreeViewItem that contains it.
                DependencyObject obj = treeView.InputHitTest(point) as DependencyObject;

                // Select the item as well if we right click directly on it...
                TreeViewItem treeViewItem = GetDependencyObjectFromVisualTree(obj, typeof(TreeViewItem)) as TreeViewItem;
                // A click on empty space finds no item and returns before the menu is touched, so
                // the menu keeps its previous items and visibility.
                if (treeViewItem == null)
                {
                    return;
                }

                // Selecting the item here raises treeView_SelectedItemChanged, which sets the menu
                // bar and toolbar for this node before the context menu is filled.
                treeViewItem.IsSelected = true;

                // SelectedItem is the node object, so the casts to each node class show which tree
                // level was clicked.
                DeviceNode devNode = treeView.SelectedItem as DeviceNode;
                GroupNode groupNode = treeView.SelectedItem as GroupNode;

                mainContextMenu.Visibility = System.Windows.Visibility.Visible;
                // The menu is rebuilt from the shared menu item fields on every right-click, and
                // each added item's Tag is set to the clicked node's Text.
                mainContextMenu.Items.Clear();
                if (groupNode != null)
                {
                    // A group node is handled by its parent type node's text: USB groups get only
                    // upgrade-all and Bluetooth groups get only audio. A group under any other
                    // type leaves the menu visible but empty.
                    if (groupNode.Parent.Text == "USB")
                    {
                        miUpgradeAll.Tag = groupNode.Text;
                        mainContextMenu.Items.Add(miUpgradeAll);
                    }
                    else if (groupNode.Parent.Text == "BLUETOOTH")
                    {
                        miAudio.Tag = groupNode.Text;
                        mainContextMenu.Items.Add(miAudio);
                    }
                }
                else if (devNode != null)
                {
                    // A device node gets all six items, each tagged with the device's display
                    // name, such as "Device0" as assigned during the tree refresh.
                    miUpgrade.Tag = devNode.Text;
                    miRetrieveLog.Tag = devNode.Text;
                    miIdentify.Tag = devNode.Text;
                    miInformation.Tag = devNode.Text;
                    miConfiguration.Tag = devNode.Text;
                    miAudio.Tag = devNode.Text;
                    mainContextMenu.Items.Add(miUpgrade);
                    mainContextMenu.Items.Add(miRetrieveLog);
                    mainContextMenu.Items.Add(miIdentify);
                    mainContextMenu.Items.Add(miInformation);
                    mainContextMenu.Items.Add(miConfiguration);
                    mainContextMenu.Items.Add(miAudio);
                }
                else
                {
                    // Root and type nodes have no actions, so the menu is hidden instead of shown
                    // empty.
                    mainContextMenu.Visibility = System.Windows.Visibility.Hidden;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        private void treeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            try
            {
                // The selection is read from mainTrv rather than from sender, so this handler
                // always reflects the main tree.
                TreeView treeView = mainTrv;
                RootNode rootNode = treeView.SelectedItem as RootNode;
                TypeNode typeNode = treeView.SelectedItem as TypeNode;
                GroupNode groupNode = treeView.SelectedItem as GroupNode;
                DeviceNode devNode = treeView.SelectedItem as DeviceNode;
                // Root, type and group nodes call ResetMenuToolBar first. The device branch
                // enables its twelve controls, six menu items and six toolbar buttons, without a
                // reset beforehand.
                if (rootNode != null || typeNode != null)
                {
                    ResetMenuToolBar();
                }
                else if (groupNode != null)
                {
                    ResetMenuToolBar();
                    // Group enabling mirrors the context menu: USB groups enable upgrade and
                    // Bluetooth groups enable audio, in both the menu and the toolbar.
                    if (groupNode.Parent.Text == "USB")
                    {
                        upgradeMen.IsEnabled = true;
                        tbUpgradeBtn.IsEnabled = true;
                    }
                    else if (groupNode.Parent.Text == "BLUETOOTH")
                    {
                        audioMen.IsEnabled = true;
                        tbAudioBtn.IsEnabled = true;
                    }
                }
                else if (devNode != null)
                {
                    upgradeMen.IsEnabled = true;
                    retrieveLogMen.IsEnabled = true;
                    configurationMen.IsEnabled = true;
                    identifyMen.IsEnabled = true;
                    informationMen.IsEnabled = true;
                    audioMen.IsEnabled = true;
                    tbUpgradeBtn.IsEnabled = true;
                    tbRetrieveLogBtn.IsEnabled = true;
                    tbConfigurationBtn.IsEnabled = true;
                    tbIdentifyBtn.IsEnabled = true;
                    tbInformationBtn.IsEnabled = true;
                    tbAudioBtn.IsEnabled = true;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        private void updateTreeView_DoWork(object sender, DoWorkEventArgs e)
        {
            // The argument is passed straight through as the result; the tree rebuild itself
            // happens in the completion handler.
            e.Result = e.Argument;
        }

        /// <summary>
        /// Rebuilds the whole device tree. It clears every existing type, group and device node and
        /// re-adds the root under this machine's name. It then places supported USB serial ports
        /// into per-product groups with stable DeviceN names and adds one group per discovered
        /// Bluetooth device. All of this runs inside one synchronous Dispatcher.Invoke, so the tree
        /// collections are changed on the UI thread.
        /// </summary>
        private void updateTreeView_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // productNode is reused for each group created below, for USB products and Bluetooth
            // devices alike.
            GroupNode productNode = null;

            try
            {
                UpdateStatusBar("SEARCHING FOR DEVICES", Brushes.Green);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    // ATMEL's DFU mode doesn't permit a re-enumeration until a reset is performed.  Most devices are just put into ATMEL
                    // DFU mode when being programmed (as that is when we have access to the internal flash).  But some of the accessories
                    // are now put into ATMEL DFU mode when in "test" mode (APX 7100L and APX 4000).  This becomes an issue when we refresh
                    // the UI after a programming as no device can be found.  This code checks to see if the device actually is in ATMEL
                    // DFU mode, and resets it with the DFU-Reset command so that BlueCore/NXP images will be recognized (as they won't stay
                    // in ATMEL DFU).
                    if (AccyUtils.IsDeviceInAtmelDFUMode())
                        AccyUtils.ResetAtmel(AppConstants.ATMEL_RESET_TIMEOUT);

                    // DeviceTypeList is emptied and then refilled with the same rootNode instance
                    // after its children are removed.
                    this.DeviceTypeList.Clear();

                    // Clear the existing devices...
                    foreach (TypeNode type in rootNode.Types)
                    {
                        foreach (GroupNode group in type.Groups)
                        {
                            // Removing by index from the last element down keeps the remaining
                            // indexes valid while the collection shrinks.
                            for (int i = group.Devices.Count - 1; i >= 0; i--)
                            {
                                group.Devices.RemoveAt(i);
                            }
                        }
                    }
                    for (int i = rootNode.Types.Count - 1; i >= 0; i--)
                    {
                        rootNode.Types.RemoveAt(i);
                    }

                    // The root is renamed to the current machine name on every refresh.
                    rootNode.Text = System.Environment.MachineName;
                    rootNode.IconPath = "Images\\Computer.png";

                    DeviceTypeList.Add(rootNode);

                    TypeNode typeNode;

                    Dictionary<string, string> devicesDictUSB = new Dictionary<string, string>();

                    // GetUSBDevicesList fills devicesDictUSB keyed by port name. Each value is
                    // later looked up as a key in supDevicesDict to find a product ID. When the
                    // call returns false, no USB type node is added at all.
                    if (GetUSBDevicesList(supDevicesDict, ref devicesDictUSB))
                    {
                        // CHANGE: The following block will pre-enumerate the devices before matching per-product
                        foreach (string portName in devicesDictUSB.Keys)
                        {
                            // Before grouping, each port is briefly opened through the shared
                            // currentDevice, sent EnterAtmelTestMode and closed again. A port that
                            // fails to connect is skipped here but is still grouped below.
                            currentDevice = new rs232Device(null);
                            currentDevice.deviceConfig.PortName = portName;

                            if (currentDevice != null)
                            {
                                bool res = ConnectRS232(ref currentDevice, portName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
                                if (res)
                                {
                                    AccyUtils.EnterAtmelTestMode(currentDevice);
                                    AccyUtils.DisconnectRS232(ref currentDevice);
                                }
                            }
                        }

                        typeNode = new TypeNode();
                        typeNode.Text = "USB";
                        typeNode.IconPath = "Images\\usb.png";
                        rootNode.Types.Add(typeNode);

                        // bSeenProduct records which product IDs already have a group node, so a
                        // second device of the same product joins the existing group. Product IDs
                        // index it directly, so every ID must be below MAX_PRODUCTS.
                        bool[] bSeenProduct = new bool[MAX_PRODUCTS];
                        string strDevice = "";

                        // CHANGE: The following block will take the enumerated list and assign it the *consistent* device name
                        foreach (KeyValuePair<string, string> entry in devicesDictUSB)
                        {
                            // deviceNumDict and deviceNum are fields that persist across
                            // refreshes, so a port keeps the name it got first. For example, with
                            // COM3 already named Device0 and deviceNum at 1, a new COM5 becomes
                            // Device1 and COM3 stays Device0. This code never removes entries, so
                            // names are not reused.
                            if (!deviceNumDict.ContainsKey(entry.Key))
                            {
                                deviceNumDict.Add(entry.Key, "Device" + deviceNum.ToString());
                                deviceNum++;
                            }
                        }

                        for (int i = 0; i < MAX_PRODUCTS; i++)
                        {
                            bSeenProduct[i] = false;
                        }

                        // CHANGE: The following block will use the consistent naming to assign the device to the matched product
                        foreach (KeyValuePair<string, string> entry in deviceNumDict)
                        {
                            // The loop walks every port ever named, not only those present now.
                            // TryGetValue leaves strDevice null for a port that is gone, and the
                            // null check then skips it.
                            devicesDictUSB.TryGetValue(entry.Key, out strDevice);

                            // A port whose reported device is not a supported key is left out of
                            // the tree.
                            if ((strDevice != null) && supDevicesDict.ContainsKey(strDevice))
                            {
                                // The product ID byte indexes bSeenProduct, configInfo and
                                // upakList and picks the icon file; ID 12, for example, gives
                                // Images\accy_icon12.png.
                                supDevicesDict.TryGetValue(strDevice, out byte id);

                                if (!bSeenProduct[id])
                                {
                                    productNode = new GroupNode();
                                    productNode.Parent = typeNode;
                                    productNode.Text = configInfo[id].productName;
                                    productNode.ProductID = id;
                                    productNode.IconPath = "Images\\accy_icon" + productNode.ProductID.ToString() + ".png";
                                    productNode.UpakList = upakList[productNode.ProductID];
                                    typeNode.Groups.Add(productNode);
                                    bSeenProduct[id] = true;
                                }

                                // The group is looked up again by ID under the USB type node
                                // rather than taken from productNode, because productNode may hold
                                // a group created earlier in the loop for a different product.
                                DeviceNode devNode = new DeviceNode();
                                devNode.PortName = entry.Key;
                                devNode.Product = this.GetProductNode(typeNode, id);
                                // The display text is the stable DeviceN name, while PortName
                                // keeps the real port for the workers to connect to.
                                devNode.Text = entry.Value;
                                this.GetProductNode(typeNode, id).Devices.Add(devNode);
                            }
                        }
                    }

                    // Bluetooth discovery runs only when Bluetooth is enabled. Each discovered
                    // device gets its own group, labelled with its name and colon-separated
                    // address, with no device nodes beneath it, so Bluetooth actions are offered
                    // on the group.
                    if (ZaltaVex.BluetoothIsEnabled())
                    {
                        btDeviceList = ZaltaVex.DiscoverDevices(true, true, false, false);
                        if (btDeviceList.Count > 0)
                        {
                            TypeNode btTypeNode = new TypeNode();
                            btTypeNode.Text = "BLUETOOTH";
                            btTypeNode.IconPath = "Images\\bluetooth.png";
                            rootNode.Types.Add(btTypeNode);

                            for (int i = 0; i < btDeviceList.Count; i++)
                            {
                                productNode = new GroupNode();
                                productNode.Parent = btTypeNode;
                                productNode.Text = btDeviceList[i].DeviceName + " [" + AccyUtils.MacWithColons(this.btDeviceList[i].DeviceAddress.ToString()) + "]";
                                productNode.IconPath = "Images\\APX_7000.jpg";
                                productNode.BtAddress = btDeviceList[i].DeviceAddress;
                                btTypeNode.Groups.Add(productNode);
                            }
                        }
                    }
                }));
                // Dispatcher.Invoke is synchronous, so the tree is complete by the time the status
                // text is cleared.
                UpdateStatusBar("", null);
            }
            catch (Exception ex)
            {
                // A missing Bluetooth stack is reported as a disabled or unsupported adapter
                // rather than as the generic error. The match is on the exception's message text,
                // so it depends on that exact wording.
                if (ex.Message.Contains("No supported Bluetooth protocol stack found"))
                {
                    CustomMessageBox.Show("Bluetooth is disabled or unsupported on this PC." + Environment.NewLine + "Please enable Bluetooth and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }
                else
                {
                    Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                    this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                    {
                        CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                    }));
                }
            }
        }

        private void disableControls_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                // Disables the navigation tab control and the Bluetooth discovery menu item, then
                // resets the menu and toolbar.
                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    this.leftTabCtrl.IsEnabled = false;
                    this.discoverBTMen.IsEnabled = false;

                    ResetMenuToolBar();
                }));
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        private void enableControls_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                // Reverses the disabling: navigation and discovery come back and the menu and
                // toolbar are reset. Close is enabled only when rightTabOpen reports an open tab.
                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    this.leftTabCtrl.IsEnabled = true;
                    this.discoverBTMen.IsEnabled = true;

                    ResetMenuToolBar();

                    if (rightTabOpen())
                    {
                        this.closeMen.IsEnabled = true;
                    }
                    else
                    {
                        this.closeMen.IsEnabled = false;
                    }
                }));
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        private void enableClose_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                // Enables the Close menu item once its worker completes.
                this.closeMen.IsEnabled = true;
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        private void close_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                // Runs closeMain once the close worker has finished.
                closeMain();
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
        }

        /// <summary>
        /// Runs on a worker thread with the clicked DeviceNode as argument. It connects to the
        /// device's port, switches the device to factory test mode if the product is marked for it,
        /// and runs IdentifyDevice with the product's LED list.
        /// </summary>
        private void deviceIdentifyWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                DeviceNode item = (DeviceNode)e.Argument;
                // A product whose first LED entry is "N/A" cannot be identified, so the user is
                // told and the method returns without opening the port.
                if (configInfo[item.Product.ProductID].leds[0] == "N/A")
                {
                    // statusBarTimerStop is set on every exit path here (unsupported, success,
                    // failed connect and exception), so the status bar always stops flashing.
                    this.statusBarTimerStop = true;

                    this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                    {
                        CustomMessageBox.Show(MainHandler.WPFHandler, "This feature is not supported for this device.", "APS", MessageBoxButton.OK, MessageBoxImage.Information);
                    }));

                    UpdateTreeView();
                    EnableControls();

                    return;
                }

                bool res;

                // currentDevice is the shared connection field also used by the tree refresh and
                // the information worker, so these operations must not run at the same time.
                res = ConnectRS232(ref currentDevice, item.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);

                if (res)
                {
                    // If it's a tablet, send the factory test mode...
                    if (configInfo[item.Product.ProductID].sendFactoryTest)
                    {
                        // The one-second pause after the test-mode command comes before any
                        // identify command is sent.
                        AccyUtils.EnterAtmelTestMode(currentDevice);
                        Thread.Sleep(1000);
                    }
                    // The port is closed right after identification so the next operation can open
                    // it again.
                    IdentifyDevice(ref currentDevice, configInfo[item.Product.ProductID].leds);
                    DisconnectRS232(ref currentDevice);
                }
                else
                {
                    this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                    {
                        CustomMessageBox.Show(MainHandler.WPFHandler, "Unable to connect to device.  Please reconnect USB cable and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                    }));
                }
                this.statusBarTimerStop = true;
            }
            catch (Exception ex)
            {
                this.statusBarTimerStop = true;

                // An exception may leave the port open, so the shared connection is closed if one
                // exists.
                if (currentDevice != null)
                {
                    DisconnectRS232(ref currentDevice);
                }

                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
            finally
            {
                // Whatever path was taken, the tree is refreshed and the controls re-enabled when
                // the worker ends.
                UpdateTreeView();
                EnableControls();
            }
        }

        /// <summary>
        /// Reads and shows a device's firmware version. Two product IDs are read through the HID
        /// DFU library instead of the serial port. All others connect over serial, request device
        /// info and wait for deviceInfo to be set, optionally add a build checksum and voice-prompt
        /// languages, and show the assembled version string.
        /// </summary>
        private void deviceInformationWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                DeviceNode item = (DeviceNode)e.Argument;

                bool res;

                // APX 8500iE and APX 8550 (DFU mode enumeration)
                if (item.Product.ProductID == 35 || item.Product.ProductID == 36)
                {
                    // The vendor and product IDs are passed to hidDfuConnect with bcd 0 and usage
                    // page 0xFF00. A nonzero return code or a zero dfuPID counts as a failed
                    // connection.
                    const ushort VID = 0x0CAD, PID_8500IE = 0x1510, PID_8550 = 0x1511;
                    ushort pid = item.Product.ProductID == 36 ? PID_8550 : PID_8500IE;
                    ushort bcd = 0;
                    ushort usagePage = 0xFF00;

                    int rc_conn = HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuConnect(VID, pid, bcd, usagePage, out ushort dfuPID);
                    // The flashing stops as soon as the connect attempt returns, before either
                    // outcome is reported.
                    this.statusBarTimerStop = true;

                    if (rc_conn != 0 || dfuPID == 0)
                    {
                        // The library's last-error text is read from an ANSI string pointer and
                        // added to the message when it is not null.
                        string errorDetail = Marshal.PtrToStringAnsi(HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetLastError());
                        this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                        {
                            CustomMessageBox.Show(MainHandler.WPFHandler, "Unable to connect to device for version read." + (errorDetail != null ? "\n" + errorDetail : ""), "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                        }));
                        UpdateTreeView();
                        EnableControls();
                        return;
                    }

                    // Query the length of the firmware version string first, then read it
                    ushort versionLen = 0;
                    // Two-call pattern: the first call, with a null buffer, only returns the
                    // needed length in versionLen; the second fills a buffer of that capacity.
                    HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetFirmwareVersions(null, out versionLen, 0);
                    string deviceFwVer = string.Empty;
                    if (versionLen > 0)
                    {
                        StringBuilder versionBuf = new StringBuilder(versionLen);
                        int readRes = HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuGetFirmwareVersions(versionBuf, out versionLen, 0);
                        // The raw text is cleaned only on a zero return: NULs and whitespace are
                        // trimmed, one trailing semicolon is removed, and commas become dots, so
                        // "1,2,3;\0" becomes "1.2.3".
                        if (readRes == 0)
                            deviceFwVer = versionBuf.ToString().Trim('\0').Trim().TrimEnd(';').Replace(',', '.');
                    }

                    // The HID connection is closed before the result dialog is shown.
                    HidDfuAPI.HidDfu_BlueSuite4_0_11.hidDfuDisconnect();

                    // A failed or empty read still shows a dialog, with "Unknown" as the version.
                    string displayVersion = deviceFwVer.Length > 0 ? deviceFwVer : "Unknown";
                    this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                    {
                        CustomMessageBox.Show(MainHandler.WPFHandler, "Version: " + displayVersion, "Device Information", MessageBoxButton.OK, MessageBoxImage.Information);
                    }));
                    UpdateTreeView();
                    EnableControls();
                    return;
                }

                res = ConnectRS232(ref currentDevice, item.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);

                if (res)
                {
                    // ReadUSBData is attached before any request so that replies are received, and
                    // each path that closes the port below detaches it with -= first.
                    currentDevice.dataReceivedEvent += new SerialDataReceivedEventHandler(ReadUSBData);

                    // If it's a tablet, send the factory test mode...
                    if (configInfo[item.Product.ProductID].sendFactoryTest)
                    {
                        AccyUtils.EnterAtmelTestMode(currentDevice);
                        Thread.Sleep(1000);
                    }

                    // Clear out the deviceInfo in case we're getting info for more than one product launch...
                    deviceInfo = null;

                    // deviceInfo is cleared right before the request because the wait below treats
                    // any non-null value as the reply, so a value left over from an earlier read
                    // would be taken as this device's answer.
                    AccyUtils.GetDeviceInfo(currentDevice);

                    // Waits up to 200 polls of 10 ms, about two seconds, for deviceInfo to become
                    // non-null.
                    for (int i = 0; i < 200; i++)
                    {
                        if (deviceInfo != null)
                            break;
                        Thread.Sleep(10);
                    }

                    // No reply within the wait ends the read with an information dialog and closes
                    // the port.
                    if (deviceInfo == null)
                    {
                        this.statusBarTimerStop = true;

                        this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                        {
                            CustomMessageBox.Show(MainHandler.WPFHandler, "No information available for this device", "APS", MessageBoxButton.OK, MessageBoxImage.Information);
                        }));

                        if (currentDevice != null)
                        {
                            currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                            DisconnectRS232(ref currentDevice);
                        }

                        return;
                    }

                    // The version is the text before the first underscore, with empty parts
                    // skipped, so "_1.2.3_X" gives "1.2.3". A reply made only of underscores has
                    // no parts, and the [0] index then throws into the generic error path.
                    string version = AccyUtils.ByteArrayToString(deviceInfo).Split("_".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)[0];

                    // Some NXP 88K products require the version to be parsed differently (to remove extra bytes of data)...
                    if (configInfo[item.Product.ProductID].nxpku84 || item.Product.ProductID == 23 || item.Product.ProductID == 25 || item.Product.ProductID == 26 || item.Product.ProductID == 27 || item.Product.ProductID == 28)
                    {
                        // For these products the version is cut at the first NUL, so "1.2.3\0\x05"
                        // becomes "1.2.3".
                        version = version.Split("\0".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)[0];
                    }

                    // Some products require more information about the version to be retrieved.
                    if (configInfo[item.Product.ProductID].multipleVersions)
                    {
                        string fwChecksum = string.Empty;

                        // deviceInfo is reset again so the version reply is not mistaken for the
                        // checksum reply.
                        deviceInfo = null;

                        // The checksum request uses the product's own command from configInfo and
                        // waits for a reply within the same two-second limit.
                        AccyUtils.GetDeviceFWChecksum(currentDevice, configInfo[item.Product.ProductID].csCommand);

                        for (int i = 0; i < 200; i++)
                        {
                            if (deviceInfo != null)
                                break;
                            Thread.Sleep(10);
                        }

                        // A reply is appended in hex as " (Build: …)". No reply, or an empty hex
                        // string, leaves the version unchanged rather than failing.
                        if (deviceInfo != null)
                        {
                            fwChecksum = AccyUtils.ByteArrayToHexString(deviceInfo);
                            if (fwChecksum != string.Empty)
                                version = version + " (Build: " + fwChecksum + ")";
                        }
                    }

                    // The language codes are different based on the product.  We'll check that here...
                    List<string> langCode = null;
                    // Voice-prompt products also report their languages. The device is told to
                    // enter CSR mode, the serial port is closed, and the code waits for that mode
                    // before querying languages with a 10000 timeout argument.
                    if (configInfo[item.Product.ProductID].voicePrompts)
                    {
                        AccyUtils.EnterCSRMode(currentDevice);

                        Thread.Sleep(500);

                        // CHANGE: This code changes tack a little bit.  Instead of changing the SerialDataReceivedEventHandler, we'll just
                        // close the device and reopen it.
                        currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                        AccyUtils.DisconnectRS232(ref currentDevice);

                        // CHANGE (APS 4.6.12): Many of the products were being improperly identified because the device was being inspected
                        // before it was entering CSR mode.  This code will wait for 20 seconds max for the device to have entered CSR mode so
                        // that we can properly determine the language information.
                        int i = 0;
                        // Polls every 500 ms for at most 40 checks. If the mode never appears, i
                        // ends at exactly 20000, which the check below treats as the timeout; a
                        // break at 19500 or earlier leaves i below it.
                        for (i = 0; i < 20000; i += 500)
                        {
                            if (AccyUtils.IsDeviceInCSRMode())
                                break;
                            else
                                Thread.Sleep(500);
                        }

                        if (i == 20000)
                        {
                            this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                            {
                                CustomMessageBox.Show(MainHandler.WPFHandler, "Unable to retrieve language information.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                            }));
                        }
                        else
                        {
                            langCode = AccyUtils.GetLanguageInfo(currentDevice, AppConstants.DEFAULT_INSTALL_DIR, 10000, AppConstants.VP_LANGUAGES_DICT);
                            Thread.Sleep(1000);

                            // Language codes are appended in parentheses, separated by commas, so
                            // "1.2.3" with en and fr becomes "1.2.3 (en, fr)". A null or empty
                            // list adds nothing.
                            if (langCode != null && langCode.Count > 0)
                            {
                                version += " (";
                                for (int j = 0; j < langCode.Count; j++)
                                {
                                    version += langCode[j];
                                    if (j < langCode.Count - 1)
                                        version += ", ";
                                }
                                version += ")";
                            }
                            // ExitCSRMode runs only after a language query; the timeout branch
                            // does not call it.
                            AccyUtils.ExitCSRMode(AppConstants.DEFAULT_INSTALL_DIR, AppConstants.CSR_EXIT_TIMEOUT);
                        }
                    }

                    // The flashing stops before the final version dialog, which shows whatever
                    // parts were gathered.
                    this.statusBarTimerStop = true;

                    this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                    {
                        CustomMessageBox.Show(MainHandler.WPFHandler, "Version: " + version, "Device Information", MessageBoxButton.OK, MessageBoxImage.Information);
                    }));

                    // currentDevice is checked for null before the handler is detached and the
                    // port closed, as the voice-prompt branch has already disconnected it by
                    // reference.
                    if (currentDevice != null)
                    {
                        currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                        AccyUtils.DisconnectRS232(ref currentDevice);
                    }
                }
                else
                {
                    // A failed serial connection never attached the handler, so only the status
                    // bar and the user message are handled.
                    this.statusBarTimerStop = true;

                    this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                    {
                        CustomMessageBox.Show(MainHandler.WPFHandler, "Unable to connect to device.  Please reconnect USB cable and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                    }));
                }
            }
            catch (Exception ex)
            {
                // An exception at any step stops the flashing and, if a serial connection exists,
                // detaches the handler and closes the port.
                this.statusBarTimerStop = true;

                if (currentDevice != null)
                {
                    currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
                    AccyUtils.DisconnectRS232(ref currentDevice);
                }

                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);

                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error 1015: " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
                }));
            }
            finally
            {
                // This cleanup also runs after the early returns in the HID branch and the
                // no-reply branch.
                UpdateTreeView();
                EnableControls();
            }
        }
        #endregion
    }
}
