// USB enumeration and mode detection, the flashing/DFU tool calls, file helpers and window helpers.
// The device list is the stand-in's (FlashTools.UsbBus, setting ACCY_USB_BUS); the tools are the
// stand-in programs in stubs/FlashTools. There is no user32 here: the window helpers find no window.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using FlashTools;
using Microsoft.Win32;
using rs232;

namespace accyUtils
{
    public static partial class AccyUtils
    {
        const string SettingsKey = @"HKEY_CURRENT_USER\Software\AccyUtils";

        /// <summary>"VID_0CAD&amp;PID_1510" and "0100" give "VID_0CAD&amp;PID_1510&amp;REV_0100" (the configuration's lookup keys).</summary>
        public static string BuildUSBLookupKey(string deviceId, string revisionId)
        {
            return string.IsNullOrEmpty(revisionId) ? deviceId.ToUpperInvariant() : (deviceId + "&REV_" + revisionId).ToUpperInvariant();
        }

        /// <summary>Revision of the device with this hardware id and instance name ("" when not attached).</summary>
        public static string GetUSBRevisionIDFromRegistry(string deviceId, string instance)
        {
            UsbDevice dev = UsbBus.List().FirstOrDefault(d => string.Equals(d.HardwareId, deviceId, StringComparison.OrdinalIgnoreCase) &&
                                                              (instance == null || string.Equals(d.Name, instance, StringComparison.OrdinalIgnoreCase)));
            return dev == null ? string.Empty : dev.Revision;
        }

        static bool IsSupported(Dictionary<string, byte> supportedDevices, UsbDevice dev, out string key)
        {
            key = BuildUSBLookupKey(dev.HardwareId, dev.Revision);
            string k = key;
            return dev.PortName != string.Empty &&
                   (supportedDevices.ContainsKey(k) || supportedDevices.Keys.Any(s => k.StartsWith(s, StringComparison.OrdinalIgnoreCase)));
        }

        /// <summary>Adds port name → lookup key for every attached supported device in its serial (CDC) mode.</summary>
        public static bool GetUSBDevicesList(Dictionary<string, byte> supportedDevices, ref Dictionary<string, string> devices)
        {
            if (devices == null)
                devices = new Dictionary<string, string>();
            foreach (UsbDevice dev in UsbBus.List().Where(d => d.Mode == "CDC"))
            {
                string key;
                if (IsSupported(supportedDevices, dev, out key) && !devices.ContainsKey(dev.PortName))
                    devices.Add(dev.PortName, key);
            }
            return devices.Count > 0;
        }

        public static bool IsDeviceInAtmelCDCMode(Dictionary<string, byte> supportedDevices, string portName)
        {
            string key;
            return UsbBus.List().Any(d => d.Mode == "CDC" && d.PortName == portName && IsSupported(supportedDevices, d, out key));
        }

        public static bool IsDeviceInAtmelDFUMode() { return UsbBus.Find(UsbBus.AtmelDfuId) != null; }

        public static bool IsDeviceInCSRMode() { return UsbBus.Find(UsbBus.CsrDfuId) != null; }

        public static bool IsDeviceInNxpDFUMode() { return UsbBus.Find(UsbBus.NxpDfuId) != null; }

        /// <summary>Makes the driver search use the installed drivers before Windows Update (a machine setting).</summary>
        public static bool SetDriverSearchingOrderInRegistry()
        {
            try
            {
                Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\DriverSearching", "SearchOrderConfig", 0);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Remembers the folder of the last file picked.</summary>
        public static void SaveLastDirectory(string fileName)
        {
            try { Registry.SetValue(SettingsKey, "LastDirectory", Path.GetDirectoryName(fileName)); }
            catch (Exception) { }
        }

        /// <summary>True when every line is an Intel HEX record with a good checksum and the file ends with an end-of-file record.</summary>
        public static bool HexFileIsValid(string fileName)
        {
            try
            {
                string[] lines = File.ReadAllLines(fileName).Select(l => l.Trim()).Where(l => l.Length > 0).ToArray();
                foreach (string line in lines)
                {
                    if (line[0] != ':' || line.Length < 11 || line.Length % 2 == 0)
                        return false;
                    byte[] rec = HexStringToByteArray(line.Substring(1));
                    if (rec.Length != rec[0] + 5 || rec[3] > 5 || rec.Sum(b => b) % 256 != 0)
                        return false;
                }
                return lines.Length > 0 && lines[lines.Length - 1].StartsWith(":00000001", StringComparison.Ordinal);
            }
            catch (Exception)
            {
                return false;
            }
        }

        // The flashing and DFU programs (stand-ins in stubs/FlashTools). installDir is where the real programs live.
        public static bool UpgradeAtmel(string hexFile, string memSize, int timeoutMs) { return BatchIsp.Program(hexFile, memSize, timeoutMs); }

        public static bool ResetAtmel(int timeoutMs) { return BatchIsp.Reset(timeoutMs); }

        public static bool UpgradeCSR(string installDir, string image, int timeoutMs) { return DfuWizard.Upgrade(image, timeoutMs); }

        public static bool ExitCSRMode(string installDir, int timeoutMs) { return PsTool.ExitCsrMode(timeoutMs); }

        public static bool SetHostInterfaceToUart(rs232Device device, string installDir, int timeoutMs) { return PsTool.SetHostInterface("UART", timeoutMs); }

        /// <summary>Names of the voice-prompt languages on the device (codes looked up in languages; unknown codes shown as they are).</summary>
        public static List<string> GetLanguageInfo(rs232Device device, string installDir, int timeoutMs, Dictionary<string, string> languages)
        {
            List<string> codes = PsTool.ReadLanguages(timeoutMs);
            if (codes == null)
                return null;
            return codes.Select(c => c.Trim().ToUpperInvariant())
                        .Select(c => languages.ContainsKey(c) ? languages[c] : c).ToList();
        }

        // Window helpers: stand-ins for user32 (not on this machine); no window is ever found.
        public static IntPtr FindWindow(string className, string windowName) { return IntPtr.Zero; }

        public static List<IntPtr> GetAllChildrenWindowHandles(IntPtr parent, int maxCount) { return new List<IntPtr>(); }

        public static string GetControlText(IntPtr handle) { return string.Empty; }

        public static bool ShowWindowAsync(IntPtr handle, int command) { return false; }

        public static bool SetForegroundWindow(IntPtr handle) { return false; }
    }
}
