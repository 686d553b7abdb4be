/*
 * Drives the main window's device operations: firmware upgrade, log retrieval, identify and
 * information, plus the enabling, disabling and status-bar feedback around them. A menu action
 * checks the selected device's product entry in configInfo, clears the right-hand tab panel, then
 * opens an Upgrade or RetrieveLog tab, or hands the device to a BackgroundWorker. While a tab is
 * open the device controls are disabled and only the close menu stays enabled. Before an upgrade,
 * some products are queried over a serial port so that every selected device's hardware revision
 * can be compared. Work started from other threads reaches the UI through Dispatcher.Invoke, and
 * failures are logged to Debug and shown as error 1015.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.IO;
using System.Threading;
using System.Diagnostics;
using System.ComponentModel;
using System.Windows.Interop;
using System.Windows.Threading;
using System.IO.Ports;

namespace Accessory.Programming.Software
{
	/// <summary>
	/// Interaction logic for Main.xaml
	/// </summary>
	public partial class Main : Window
	{
		/// <summary>
		/// Scans the groups under usbNode in order and returns the first whose ProductID equals
		/// productID. It returns null when no group matches, and also when the scan throws; in that
		/// case the error box is shown first.
		/// </summary>
		private GroupNode GetProductNode(TypeNode usbNode, int productID)
		{
			try
			{
				foreach(GroupNode gn in usbNode.Groups)
				{
					if(gn.ProductID == productID)
					{
						return gn;
					}
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
			return null;
		}

		/// <summary>
		/// Starts the static updateTreeviewWorker. A BackgroundWorker throws if RunWorkerAsync is
		/// called while it is still running. Exceptions whose message contains that busy text are
		/// not shown, so a request that overlaps a running refresh is dropped rather than queued.
		/// </summary>
		public static void UpdateTreeView()
		{
			try
			{
				updateTreeviewWorker.RunWorkerAsync();
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				if(!ex.Message.Contains("This BackgroundWorker is currently busy and cannot run multiple tasks concurrently"))
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
		}
		
		/// <summary>
		/// Uses a synchronous Dispatcher.Invoke at Background priority, so it can be called from a
		/// worker thread. It returns only after the left tab control, the discover menu and every
		/// device menu and toolbar item are disabled.
		/// </summary>
		public void DisableControls()
		{
			try
			{
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					leftTabCtrl.IsEnabled = false;
					discoverBTMen.IsEnabled = false;
					ResetMenuToolBar();
				}));
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				if(!ex.Message.Contains("This BackgroundWorker is currently busy and cannot run multiple tasks concurrently"))
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
		}
		
		/// <summary>
		/// Starts the static enableControlsWorker. As with UpdateTreeView, a call made while that
		/// worker is busy is swallowed without an error box, so only one enable pass runs at a
		/// time.
		/// </summary>
		public static void EnableControls()
		{
			try
			{
				enableControlsWorker.RunWorkerAsync();
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				if(!ex.Message.Contains("This BackgroundWorker is currently busy and cannot run multiple tasks concurrently"))
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
		}
		
		/// <summary>
		/// Starts the static enableCloseWorker. A call made while the worker is still running is
		/// dropped silently.
		/// </summary>
		public static void EnableClose()
		{
			try
			{
				enableCloseWorker.RunWorkerAsync();
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				if(!ex.Message.Contains("This BackgroundWorker is currently busy and cannot run multiple tasks concurrently"))
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
		}
		
		/// <summary>
		/// Starts the static closeWorker. A second call made while the worker is running throws
		/// inside RunWorkerAsync, and that busy case is not shown to the user.
		/// </summary>
		public static void CloseAll()
		{
			try
			{
				closeWorker.RunWorkerAsync();
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				if(!ex.Message.Contains("This BackgroundWorker is currently busy and cannot run multiple tasks concurrently"))
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}
			}
		}

		/// <summary>
		/// Disables seven menu items and the seven toolbar buttons of the same names, as pairs. It
		/// touches controls directly, so it must run on the UI thread, which is why DisableControls
		/// calls it inside its Invoke.
		/// </summary>
		private void ResetMenuToolBar()
		{
			try
			{
				upgradeMen.IsEnabled = false;
				retrieveLogMen.IsEnabled = false;
				identifyMen.IsEnabled = false;
				informationMen.IsEnabled = false;
				configurationMen.IsEnabled = false;
				audioMen.IsEnabled = false;
				writeMen.IsEnabled = false;
				tbUpgradeBtn.IsEnabled = false;
				tbRetrieveLogBtn.IsEnabled = false;
				tbIdentifyBtn.IsEnabled = false;
				tbInformationBtn.IsEnabled = false;
				tbConfigurationBtn.IsEnabled = false;
				tbAudioBtn.IsEnabled = false;
				tbWriteBtn.IsEnabled = false;
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Sets the right status-bar text on the UI thread. A null color leaves the current
		/// foreground as it is. For example, UpdateStatusBar("", null) blanks the text but keeps
		/// whatever brush the last message set.
		/// </summary>
		private void UpdateStatusBar(string text, SolidColorBrush color)
		{
			try
			{
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					if(color != null)
					{
						sbTextRight.Foreground = color;
					}
					sbTextRight.Text = text;
				}));
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Each tab's content is matched by its runtime type name. Audio and Configuration views
		/// get their Cleanup call before the tabs are removed. Every item in rightTabCtrl must be a
		/// CloseableTabItem, or the foreach cast throws and the panel is left as it was.
		/// </summary>
		public void CleanUpRightPanel()
		{
			try
			{
				TabControl rightTC = this.FindName("rightTabCtrl") as TabControl;
				foreach(apsUtils.CloseableTabItem ci in rightTC.Items)
				{
					if(ci.Content.GetType().Name == "Audio")
					{
						Audio Audio = (Audio)ci.Content;
						Audio.Cleanup();
					}
					else if(ci.Content.GetType().Name == "Configuration")
					{
						Configuration Configuration = (Configuration)ci.Content;
						Configuration.Cleanup();
						// Removes from the last index down, so earlier indices do not shift. With
						// three devices it removes index 2, then 1, then 0, leaving
						// configNode.Devices empty.
						for(int c = configNode.Devices.Count - 1; c >= 0; c--)
						{
							configNode.Devices.RemoveAt(c);
						}
					}
				}
				// Clears all tabs only after every cleanup above has run. Close is then disabled
				// because no operation tab is left to close.
				rightTC.Items.Clear();
				closeMen.IsEnabled = false;
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Shows the about box modally, so this call blocks until the dialog is closed.
		/// </summary>
		public static void aboutMain()
		{
			try
			{
				AboutDialog aboutDialog = new AboutDialog();
				aboutDialog.ShowDialog();
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}

		public static void helpMain()
		{
			try
			{
				// Builds the help file path under the application's base directory, so the file is
				// found wherever the program is installed.
				apsUtils.HelpProvider.HelpFileName = AppDomain.CurrentDomain.BaseDirectory + "help\\APS.chm";
				System.Windows.Forms.Help.ShowHelp(null, apsUtils.HelpProvider.HelpFileName, System.Windows.Forms.HelpNavigator.TableOfContents);
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
			}
		}

		/// <summary>
		/// Asks the user to confirm exit. The warning text depends on state: an upgrade in progress
		/// wins over a log retrieval, and otherwise a plain question is asked. When the user
		/// answers No and e is given, the pending close is cancelled. When called with a null e, No
		/// simply returns.
		/// </summary>
		public void exitMain(System.ComponentModel.CancelEventArgs e)
		{
			try
			{
				MessageBoxResult mbResult = MessageBoxResult.None;

				if(Upgrade.getOverallUpgradeStatus())
				{
					mbResult = apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The device is currently being upgraded.\nExiting the application will cause the device to be inoperable.\nAre you sure you want to exit this application?", "APS", MessageBoxButton.YesNo, MessageBoxImage.Question);
				}
				else if(RetrieveLog.getRetrieveLogStatus())
				{
					mbResult = apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler, "The device log is currently being retrieved.\nExiting the application will cause the device to be inoperable.\nAre you sure you want to exit this application?", "APS", MessageBoxButton.YesNo, MessageBoxImage.Question);
				}
				else
				{
					mbResult = apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Are you sure you want to exit this application?", "APS", MessageBoxButton.YesNo, MessageBoxImage.Question);
				}

				if(mbResult == MessageBoxResult.Yes)
				{
					
					// Before shutdown, the window message hook is removed from the window's
					// HwndSource. The handle is IntPtr.Zero when no native window exists yet, and
					// then there is no hook to remove.
					IntPtr hWnd = new WindowInteropHelper(this).Handle;
					if(hWnd != IntPtr.Zero)
					{
						HwndSource source = HwndSource.FromHwnd(hWnd);
						source.RemoveHook(WndProc);
					}
					Application.Current.Shutdown();
				}
				else
				{
					if(e != null)
					{
						e.Cancel = true;
					}
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Every device in devList is treated as the same product: the first device's ProductID
		/// selects the configInfo entry. The upgrade is offered only when that entry has one of the
		/// atmel, nxpku84 or qcc3095 flags set. If hwRev is also set, versions are read from the
		/// devices and all must share one hardware revision before the Upgrade tab opens.
		/// </summary>
		private void upgradeMain(List<DeviceNode> devList)
		{
			try
			{
				if(devList.Count > 0)
				{
					if(configInfo[devList[0].Product.ProductID].atmel || configInfo[devList[0].Product.ProductID].nxpku84 || configInfo[devList[0].Product.ProductID].qcc3095)
					{
						if(configInfo[devList[0].Product.ProductID].hwRev)
						{
							storeVersionInfo(devList);
							// A revision mismatch, or a version too short to hold a revision,
							// stops the flow here. One device can continue after the user types a
							// revision. Several devices are refused, because one upgrade package
							// has to fit them all.
							if(!verifyHarewareRevision(devList))
							{
								UpdateStatusBar("", null);
								if(devList.Count == 1)
								{
									HardwareRevisionDialog hrDlg = new HardwareRevisionDialog();
									hrDlg.ShowDialog();
									// An empty or cancelled revision entry aborts the upgrade. No
									// tab has been opened at this point, so nothing needs undoing.
									if(string.IsNullOrEmpty(hrDlg.Revision))
									{
										return;
									}
									else
									{
										// Builds a version string that getHardwareRevision can
										// parse. Entering "B" gives "R00.B0.00", which is 9
										// characters long, and the character at index 4 is "B".
										devList[0].Version = "R00." + hrDlg.Revision + "0.00";
									}
								}
								else
								{
									this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
									{
										apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Unable to upgrade all devices!!!" + Environment.NewLine + "All devices of the same product must have the same hardware revision for this operation." + Environment.NewLine + "Please select one device at a time to upgrade.", "APS", MessageBoxButton.OK, MessageBoxImage.Error);
									}));
									return;
								}
							}
						}
						// Existing tabs are cleaned up first, so only one operation tab is ever
						// open. An Audio or Configuration view left in the panel is released
						// before the upgrade starts.
						CleanUpRightPanel();
						Upgrade Upgrade = new Upgrade();
						Upgrade.sbControl = sbTextRight;
						Upgrade.DeviceList = devList;
						Upgrade.ProductNode = devList[0].Product;
						Upgrade.GroupName = "Select Upgrade Package:";
						apsUtils.CloseableTabItem ci = new apsUtils.CloseableTabItem(false);
						ci.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
						ci.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
						ci.Header = "Upgrade";
						ci.FontSize = 15;
						ci.Content = Upgrade;
						ci.VerticalContentAlignment = VerticalAlignment.Stretch;
						ci.HorizontalContentAlignment = HorizontalAlignment.Stretch;
						ci.IsSelected = true;
						rightTabCtrl.Items.Add(ci);
						// All device controls are disabled and only Close is enabled. The user can
						// then leave the upgrade only through the tab.
						DisableControls();
						closeMen.IsEnabled = true;
					}
					else
					{
						apsUtils.CustomMessageBox.Show("Upgrade is not supported for this device.", "APS", MessageBoxButton.OK, MessageBoxImage.Information);
					}
				}
				else
				{
					this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
					{
						apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Please select the device you want to upgrade!", "APS", MessageBoxButton.OK, MessageBoxImage.Information);
					}));
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Resets progress, image and upgrade flags on every device in the group, then upgrades
		/// them together as one list. A null group does nothing. An empty group reaches upgradeMain
		/// with no devices and gets the "select a device" message.
		/// </summary>
		private void upgradeGroupMain(GroupNode gn)
		{
			try
			{
				if(gn != null)
				{
					List<DeviceNode> devList = new List<DeviceNode>();
					foreach(DeviceNode dn in gn.Devices)
					{
						dn.ProgressValue = 0;
						dn.ImagePath = null;
						dn.IsDeviceUpgrading = false;
						dn.IsDeviceUpgraded = false;
						devList.Add(dn);
					}
					upgradeMain(devList);
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Does the same reset for a single device, then sends it to upgradeMain as a one-item
		/// list. A null device is ignored.
		/// </summary>
		private void upgradeDeviceMain(DeviceNode dn)
		{
			try
			{
				if(dn != null)
				{
					List<DeviceNode> devList = new List<DeviceNode>();
					dn.ProgressValue = 0;
					dn.ImagePath = null;
					dn.IsDeviceUpgrading = false;
					dn.IsDeviceUpgraded = false;
					devList.Add(dn);
					upgradeMain(devList);
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// For each device, this opens its serial port, subscribes ReadUSBData, and optionally puts
		/// the device in test mode. It then requests device info and polls the shared deviceInfo
		/// field every 10 ms, up to 200 times, so each device gets about 2 seconds. The whole loop
		/// runs inside Dispatcher.Invoke, so the UI thread is blocked while devices are queried.
		/// </summary>
		private void storeVersionInfo(List<DeviceNode> devList)
		{
			try
			{
				UpdateStatusBar("PLEASE WAIT ...", Brushes.Green);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					foreach(DeviceNode devNode in devList)
					{
						// A device whose port cannot be opened is skipped. Its Version keeps its
						// earlier value, which the revision check then compares.
						bool bOpenned = false;
						bOpenned = accyUtils.AccyUtils.ConnectRS232(ref currentDevice, devNode.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
						if(bOpenned)
						{
							currentDevice.dataReceivedEvent += new System.IO.Ports.SerialDataReceivedEventHandler(ReadUSBData);

							if(configInfo[devNode.Product.ProductID].sendFactoryTest)
							{
								accyUtils.AccyUtils.EnterAtmelTestMode(currentDevice);
								// Waits one second after entering test mode, before the info
								// request is sent.
								System.Threading.Thread.Sleep(1000);
							}
							// deviceInfo is cleared before each request so that the wait loop
							// below ends only on a fresh reply, not on the previous device's data.
							deviceInfo = null;
							accyUtils.AccyUtils.GetDeviceInfo(currentDevice);
							int count = 0;
							while(deviceInfo == null && count < 200)
							{
								System.Threading.Thread.Sleep(10);
								count++;
							}
							// On a timeout, the port is closed and the lambda returns. Any
							// remaining devices in the list are not queried, and the 2-second
							// sleep runs before returning.
							if(deviceInfo == null)
							{
								if(currentDevice != null)
								{
									currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
									accyUtils.AccyUtils.DisconnectRS232(ref currentDevice);
									System.Threading.Thread.Sleep(2000);
								}

								return;
							}

							// Keeps the reply text up to the first underscore. A reply of
							// "R00.B0.00_x" stores "R00.B0.00".
							devNode.Version = accyUtils.AccyUtils.ByteArrayToString(deviceInfo).Split("_".ToCharArray(),StringSplitOptions.RemoveEmptyEntries)[0];

							if(currentDevice != null)
							{
								currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
								accyUtils.AccyUtils.DisconnectRS232(ref currentDevice);
							}
						}
					}
				}));
			}
			catch(Exception ex)
			{
				statusBarTimerStop = true;
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
			finally
			{
				currentDevice.dataReceivedEvent -= new SerialDataReceivedEventHandler(ReadUSBData);
			}
		}

		/// <summary>
		/// Acts only when the product's configInfo entry has csrManualReset set. It sends the
		/// device into CSR mode, closes the port, then checks IsDeviceInCSRMode every 500 ms for up
		/// to 20 seconds. If the check succeeds in time, the host interface is set to UART and CSR
		/// mode is exited. In both cases the user is told to reset the device. Like
		/// storeVersionInfo, it runs on the UI thread through Dispatcher.Invoke.
		/// </summary>
		private void resetHostInterface(DeviceNode devNode)
		{
			try
			{
				UpdateStatusBar("PLEASE WAIT ...", Brushes.Green);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					bool bOpenned = false;
					bOpenned = accyUtils.AccyUtils.ConnectRS232(ref currentDevice, devNode.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One);
					if(bOpenned)
					{
						if(configInfo[devNode.Product.ProductID].csrManualReset)
						{
							accyUtils.AccyUtils.EnterCSRMode(currentDevice);
							Thread.Sleep(500);
							accyUtils.AccyUtils.DisconnectRS232(ref currentDevice);
							int waitCount = 0;
							for(waitCount = 0; waitCount < 20000; waitCount += 500)
							{
								if(accyUtils.AccyUtils.IsDeviceInCSRMode())
								{
									break;
								}
								System.Threading.Thread.Sleep(500);
							}
							// waitCount stays below 20000 only when the loop broke early. After 40
							// failed checks it equals 20000, and the UART step is skipped.
							if(waitCount < 20000)
							{
								bool result = accyUtils.AccyUtils.SetHostInterfaceToUart(currentDevice, AppConstants.DEFAULT_INSTALL_DIR, 10000);
								System.Threading.Thread.Sleep(1000);
								accyUtils.AccyUtils.ExitCSRMode(AppConstants.DEFAULT_INSTALL_DIR, AppConstants.CSR_EXIT_TIMEOUT);
							}
							// statusBarTimerStop is the shared flag that identifyMain and
							// informationMain set to false when they start their status-bar
							// timers. Here it is set before the reset prompt appears.
							statusBarTimerStop = true;
							apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Please reset the device and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Information);
							if(currentDevice != null)
							{
								accyUtils.AccyUtils.DisconnectRS232(ref currentDevice);
							}
						}
					}
				}));
			}
			catch(Exception ex)
			{
				statusBarTimerStop = true;
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Returns the fifth character of a version of at least 9 characters. "R00.B0.00" gives
		/// "B". Shorter strings give an empty string, and so does a null one, through the caught
		/// exception.
		/// </summary>
		public static string getHardwareRevision(string ver)
		{
			try
			{
				if(ver.Length >= 9)
				{
					return (ver.Substring(4, 1));
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
			}
			return (string.Empty);
		}

		/// <summary>
		/// Returns true only when the list is non-empty and every version, the first included, is
		/// at least 9 characters long with the same revision character. An empty list or a short
		/// first version returns false, which sends upgradeMain to its prompt-or-refuse path.
		/// </summary>
		private bool verifyHarewareRevision(List<DeviceNode> devList)
		{
			try
			{
				if(devList.Count > 0)
				{
					if(devList[0].Version.Length >= 9)
					{
						string revision = getHardwareRevision(devList[0].Version);
						foreach(DeviceNode devNode in devList)
						{
							if(devNode.Version.Length < 9 || getHardwareRevision(devNode.Version) != revision)
							{
								return (false);
							}
						}
						return (true);
					}
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
			}
			return (false);
		}

		/// <summary>
		/// Log retrieval always works on a single device. It is supported only when the product's
		/// configured logSize is above zero. The log file name is built from the current local
		/// time, using a 12-hour hour field, under the default log folder.
		/// </summary>
		private void retrieveLogMain(DeviceNode devNode)
		{
			try
			{
				List<DeviceNode> devList = new List<DeviceNode>();
				devList.Add(devNode);
				devNode.ProgressValue = 0;
				devNode.ImagePath = null;

				if(devList.Count > 0)
				{
					if(configInfo[devNode.Product.ProductID].logSize > 0)
					{
						CleanUpRightPanel();
						RetrieveLog RetrieveLog = new RetrieveLog();
						RetrieveLog.GroupName = "File Name:";
						RetrieveLog.LogFileName = AppConstants.DEFAULT_LOG_DIR + "\\" + DateTime.Now.ToString("yyyyMMdd_hhmmss") + ".xml";
						RetrieveLog.DeviceList = devList;
						RetrieveLog.sbControl = sbTextRight;
						apsUtils.CloseableTabItem tabItemRtrLog = new apsUtils.CloseableTabItem(false);
						tabItemRtrLog.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;
						tabItemRtrLog.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
						tabItemRtrLog.Header = "Retrieve Log";
						tabItemRtrLog.FontSize = 15;
						tabItemRtrLog.Content = RetrieveLog;
						tabItemRtrLog.VerticalContentAlignment = VerticalAlignment.Stretch;
						tabItemRtrLog.HorizontalContentAlignment = HorizontalAlignment.Stretch;
						tabItemRtrLog.IsSelected = true;
						rightTabCtrl.Items.Add(tabItemRtrLog);
						DisableControls();
						closeMen.IsEnabled = true;
					}
					else
					{
						apsUtils.CustomMessageBox.Show("Retrieve Log is not supported for this device.", "APS", MessageBoxButton.OK, MessageBoxImage.Information);
					}
				}
				else
				{
					apsUtils.CustomMessageBox.Show("Please select the device you want to retrieve log!", "APS", MessageBoxButton.OK, MessageBoxImage.Information);
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Runs only when the tree selection is a DeviceNode. It disables the controls, starts a
		/// one-second DispatcherTimer whose Tag carries the status text for statusBarTimer_Tick,
		/// and hands the node to deviceIdentifyWorker.
		/// </summary>
		private void identifyMain()
		{
			try
			{
				DeviceNode SelectedDevNode = mainTrv.SelectedItem as DeviceNode;
				if(SelectedDevNode != null)
				{
					DisableControls();
					DispatcherTimer timerStatusBar = new DispatcherTimer();
					timerStatusBar.Tick += new EventHandler(statusBarTimer_Tick);
					timerStatusBar.Interval = new TimeSpan(0, 0, 1);
					timerStatusBar.Tag = "THE LED ON THE DEVICE IS BLINKING";
					timerStatusBar.Start();
					// The flag is cleared after Start, and this still comes before any tick.
					// DispatcherTimer ticks on this same UI thread, so no tick can run until this
					// method returns.
					statusBarTimerStop = false;
					deviceIdentifyWorker.RunWorkerAsync(SelectedDevNode);
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}

		/// <summary>
		/// Works like identifyMain with deviceInformationWorker. The status text is also written at
		/// once, because the timer's first tick is one second away.
		/// </summary>
		private void informationMain()
		{
			try
			{
				DeviceNode SelectedDevNode = mainTrv.SelectedItem as DeviceNode;
				if(SelectedDevNode != null)
				{
					DisableControls();
					DispatcherTimer timerStatusBar = new DispatcherTimer();
					timerStatusBar.Tick += new EventHandler(statusBarTimer_Tick);
					timerStatusBar.Interval = new TimeSpan(0, 0, 1);
					timerStatusBar.Tag = "RETRIEVING DEVICE INFORMATION...PLEASE WAIT";
					timerStatusBar.Start();
					statusBarTimerStop = false;
					UpdateStatusBar((string)timerStatusBar.Tag, Brushes.Green);
					deviceInformationWorker.RunWorkerAsync(SelectedDevNode);
				}
			}
			catch(Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
				this.Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
				{
					apsUtils.CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
				}));
			}
		}
	} 
}
