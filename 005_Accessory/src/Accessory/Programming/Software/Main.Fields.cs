using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using rs232;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// The Main fields the other parts read, and the handlers of the menu and toolbar items that
    /// had none (Discover Bluetooth, Audio).
    /// </summary>
    public partial class Main : Window
    {
        // Static workers: the static UpdateTreeView/EnableControls/EnableClose/CloseAll start them;
        // the constructor hooks their completion handlers to this window.
        private static BackgroundWorker updateTreeviewWorker = new BackgroundWorker();
        private static BackgroundWorker disableControlsWorker = new BackgroundWorker();
        private static BackgroundWorker enableControlsWorker = new BackgroundWorker();
        private static BackgroundWorker enableCloseWorker = new BackgroundWorker();
        private static BackgroundWorker closeWorker = new BackgroundWorker();
        private BackgroundWorker deviceIdentifyWorker = new BackgroundWorker();
        private BackgroundWorker deviceInformationWorker = new BackgroundWorker();

        /// <summary>The main window, once constructed; owner of the message boxes.</summary>
        public static Main MainUiThread;

        public static class MainHandler
        {
            /// <summary>Owner window for message boxes; null until the main window exists.</summary>
            public static Window WPFHandler => MainUiThread;
        }

        /// <summary>The serial link of the job in progress.</summary>
        public rs232Device currentDevice = null;
        /// <summary>Set when a supported device is removed, so an upgrade waits for it to return.</summary>
        public static bool currentDeviceReset = false;
        /// <summary>USB lookup key (config column 4) to product ID.</summary>
        public static Dictionary<string, byte> supDevicesDict = new Dictionary<string, byte>();
        /// <summary>COM port to its stable "DeviceN" name.</summary>
        public static Dictionary<string, string> deviceNumDict = new Dictionary<string, string>();
        public APSInfo apsInfo = new APSInfo();

        private ObservableCollection<RootNode> _DeviceTypeList = new ObservableCollection<RootNode>();
        private ObservableCollection<GroupNode> _ConfigList = new ObservableCollection<GroupNode>();

        /// <summary>A TextBox element's words (size bytes each) as the hex text writeMain parses back.</summary>
        private static string HexWords(decimal[] value, byte size)
        {
            string format = "X" + 2 * (size > 0 && size <= 4 ? size : 1);
            return value == null ? string.Empty : string.Concat(Array.ConvertAll(value, v => ((uint)v).ToString(format)));
        }

        private void menDiscoverBT_Click(object sender, RoutedEventArgs e)
        {
            discoverBTMain();
        }

        private void menAudio_Click(object sender, RoutedEventArgs e)
        {
            audioMain();
        }

        private void tbAudioBtn_Click(object sender, RoutedEventArgs e)
        {
            audioMain();
        }
    }
}
