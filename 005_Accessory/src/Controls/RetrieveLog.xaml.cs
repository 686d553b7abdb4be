/*
 * Clicking Start disables the inputs and sets the shared retrieving flag. It copies the file name
 * and device list on the UI thread and passes them to retrieveProcess on a thread-pool thread. The
 * worker calls readLog for each device in turn and keeps only the logs that came back. It writes
 * them with writeLogFile only when there is at least one, then returns to the UI thread to clear
 * the flag, empty the status bar, relabel the button Close and call Main.EnableClose. A click on
 * the relabelled button calls Main.CloseAll instead of starting again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO.Ports;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Xml;
using accyUtils;
using rs232;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// The Retrieve Log tab: on Start, reads each listed device's log (its product's logSize bytes)
    /// over the accessory's serial frames and writes the logs as XML to LogFileName; then Start
    /// becomes Close, as in Upgrade.
    /// </summary>
    public partial class RetrieveLog : UserControl, INotifyPropertyChanged
    {
        /// <summary>Status-bar text block supplied by the host.</summary>
        public TextBlock sbControl;

        /// <summary>Shared by every RetrieveLog tab: true while a retrieval runs (exit and close ask or refuse).</summary>
        static bool retrieving = false;

        private string groupName, logFileName;
        private List<DeviceNode> deviceList;

        /// <summary>
        /// Each setter raises PropertyChanged without comparing old and new values, so bound
        /// controls refresh even when the same value is assigned again.
        /// </summary>
        public string GroupName { get => groupName; set { groupName = value; OnPropertyChanged("GroupName"); } }
        public string LogFileName { get => logFileName; set { logFileName = value; OnPropertyChanged("LogFileName"); } }
        public List<DeviceNode> DeviceList { get => deviceList; set { deviceList = value; OnPropertyChanged("DeviceList"); } }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Static, so callers can ask without an instance; the flag is shared by every tab, so true
        /// means any tab is retrieving.
        /// </summary>
        public static bool getRetrieveLogStatus()
        {
            return retrieving;
        }

        public RetrieveLog()
        {
            InitializeComponent();
        }

        private void startBtn_Click(object sender, RoutedEventArgs e)
        {
            // The button is told apart by its label: once retrieveProcess has set it to "Close", a
            // click closes everything rather than starting another pass.
            if (startBtn.Content.ToString() != "Start")
            {
                Main.CloseAll();
                return;
            }
            startBtn.IsEnabled = false;
            logFileTbx.IsEnabled = false;
            retrieving = true;
            UpdateStatusBar("RETRIEVING DEVICE LOG...DO NOT DISCONNECT ANY USB CABLES!!!", Brushes.Green);
            // Both values are copied here on the UI thread, so the worker never reads the bound
            // properties, and reassigning DeviceList later does not change the running pass; the
            // DeviceNode objects themselves are still shared.
            string fileName = LogFileName;
            List<DeviceNode> devices = new List<DeviceNode>(DeviceList);
            // The serial reads wait and sleep, so they run off the UI thread to keep the window
            // responsive.
            ThreadPool.QueueUserWorkItem(_ => retrieveProcess(fileName, devices));
        }

        /// <summary>Reads every device's log, then writes the file and offers Close.</summary>
        private void retrieveProcess(string fileName, List<DeviceNode> devices)
        {
            List<KeyValuePair<DeviceNode, byte[]>> logs = new List<KeyValuePair<DeviceNode, byte[]>>();
            // Devices are read one after another, so the total time grows with the number of
            // devices.
            foreach (DeviceNode device in devices)
            {
                byte[] log = readLog(device);
                if (log != null)
                {
                    logs.Add(new KeyValuePair<DeviceNode, byte[]>(device, log));
                }
            }
            try
            {
                // When every read failed, no file is created or overwritten.
                if (logs.Count > 0)
                {
                    writeLogFile(fileName, logs);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                // A failed write is reported as error 1015, but control still falls through so the
                // tab is reset below.
                apsUtils.CustomMessageBox.Show(Main.MainHandler.WPFHandler, "Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            // The button, status bar and Main's close state belong to the UI thread; Invoke runs
            // this there and holds the worker until it finishes.
            Dispatcher.Invoke(new Action(() =>
            {
                retrieving = false;
                UpdateStatusBar("", null);
                startBtn.Content = "Close";
                startBtn.ToolTip = "Close the current window";
                startBtn.IsEnabled = true;
                Main.EnableClose();
            }));
        }

        /// <summary>One device's log, or null (the device shows error 1014).</summary>
        private byte[] readLog(DeviceNode device)
        {
            rs232Device logDevice = null;
            byte[] log = null;
            int logSize = Main.configInfo[device.Product.ProductID].logSize;
            device.ImagePath = "Images\\Hourglass.png";
            device.StatusMessage = "Retrieving the device log.  Please DO NOT disconnect the device.";
            // Progress follows the elapsed time against the whole-log timeout until the read ends.
            Stopwatch elapsed = Stopwatch.StartNew();
            // Ticks every 500 ms on a thread-pool thread. Progress is the elapsed share of
            // RETRIEVE_LOG_TIMEOUT, capped at 99, so a quarter of the timeout reads 25. Only a
            // successful read sets 100.
            System.Timers.Timer progressTimer = new System.Timers.Timer(500);
            progressTimer.Elapsed += (s, e) => device.ProgressValue = Math.Min(99, elapsed.ElapsedMilliseconds * 100.0 / AppConstants.RETRIEVE_LOG_TIMEOUT);
            progressTimer.Start();
            try
            {
                // ConnectRS232 catches its own exceptions and returns false, which leaves log null
                // and leads to the error path.
                if (AccyUtils.ConnectRS232(ref logDevice, device.PortName, AppConstants.BAUD_RATE, AppConstants.DATA_BITS, Parity.None, StopBits.One))
                {
                    // For products flagged sendFactoryTest, the test-mode command goes first,
                    // followed by a one-second pause before the log is requested.
                    if (Main.configInfo[device.Product.ProductID].sendFactoryTest)
                    {
                        AccyUtils.EnterAtmelTestMode(logDevice);
                        Thread.Sleep(1000);
                    }
                    // Returns null when any chunk is not answered within MAX_RESPONSE_TIME; the
                    // wait applies to each chunk, not to the whole log.
                    log = AccyUtils.ReadDeviceLog(logDevice, logSize, AppConstants.MAX_RESPONSE_TIME);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
            }
            finally
            {
                // Runs whether the read succeeded, returned null or threw, so progress updates
                // stop and the port is closed in every case.
                progressTimer.Stop();
                AccyUtils.DisconnectRS232(ref logDevice);
            }
            // A null log means the connect failed, the read threw, or a chunk timed out; all three
            // give the same error 1014 status.
            if (log == null)
            {
                device.ImagePath = "Images\\Error.png";
                device.ErrorNumber = (int)Errors.UNABLE_TO_RETRIEVE_LOG;
                device.StatusMessage = "Error #" + device.ErrorNumber.ToString() + Environment.NewLine +
                    "Unable to retrieve the device log!!!\nPlease disconnect and reconnect the USB cable for this device and try again.";
                return null;
            }
            device.ProgressValue = 100;
            device.ImagePath = "Images\\CheckMark.png";
            device.StatusMessage = "The device log was retrieved successfully.";
            return log;
        }

        /// <summary>One Device element per log: name, port, product and the log bytes in hex.</summary>
        private static void writeLogFile(string fileName, List<KeyValuePair<DeviceNode, byte[]>> logs)
        {
            // XmlWriter.Create with a path creates the file or overwrites an existing one.
            XmlWriterSettings settings = new XmlWriterSettings { Indent = true };
            using (XmlWriter writer = XmlWriter.Create(fileName, settings))
            {
                writer.WriteStartElement("DeviceLogs");
                // The "s" format writes local time in sortable form, without an offset.
                writer.WriteAttributeString("Date", DateTime.Now.ToString("s"));
                foreach (KeyValuePair<DeviceNode, byte[]> entry in logs)
                {
                    writer.WriteStartElement("Device");
                    writer.WriteAttributeString("Name", entry.Key.Text);
                    writer.WriteAttributeString("Port", entry.Key.PortName);
                    writer.WriteAttributeString("Product", Main.configInfo[entry.Key.Product.ProductID].productName);
                    // Size records the byte count of the log, next to its hex text.
                    writer.WriteAttributeString("Size", entry.Value.Length.ToString());
                    writer.WriteString(AccyUtils.ByteArrayToHexString(entry.Value));
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
        }

        private void UpdateStatusBar(string text, SolidColorBrush color)
        {
            if (sbControl == null)
            {
                return;
            }
            // A null color keeps the current foreground, so clearing the text at the end leaves
            // the earlier green in place.
            if (color != null)
            {
                sbControl.Foreground = color;
            }
            sbControl.Text = text;
        }
    }
}
