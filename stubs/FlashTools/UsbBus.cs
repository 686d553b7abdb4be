// Stand-in for the Windows USB device list (SetupAPI/registry enumeration): one small key=value file
// per attached accessory in a folder (setting ACCY_USB_BUS, default <temp>/accy-usb). The accessory
// stand-in writes its own record and changes it when its mode changes; the tool stand-ins here and
// AccyUtils' detection functions read it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace FlashTools
{
    public static class UsbBus
    {
        // Hardware ids an accessory shows while its bootloaders run (the CDC id is the accessory's own).
        public const string AtmelDfuId = "VID_03EB&PID_2FF6";
        public const string CsrDfuId = "VID_0A12&PID_FFFF";
        public const string NxpDfuId = "VID_1FC9&PID_0135";

        public static string Folder
        {
            get { return Environment.GetEnvironmentVariable("ACCY_USB_BUS") ?? Path.Combine(Path.GetTempPath(), "accy-usb"); }
        }

        public static List<UsbDevice> List()
        {
            if (!Directory.Exists(Folder))
                return new List<UsbDevice>();
            return Directory.GetFiles(Folder, "*.dev").Select(f => UsbDevice.Load(Path.GetFileNameWithoutExtension(f)))
                            .Where(d => d != null).ToList();
        }

        public static UsbDevice Find(string hardwareId)
        {
            return List().FirstOrDefault(d => string.Equals(d.HardwareId, hardwareId, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class UsbDevice
    {
        public string Name;
        public Dictionary<string, string> Values = new Dictionary<string, string>();

        public string this[string key]
        {
            get { string v; return Values.TryGetValue(key, out v) ? v : ""; }
            set { Values[key] = value ?? ""; }
        }

        public string HardwareId { get { return this["HardwareId"]; } }
        public string Revision { get { return this["Revision"]; } }
        public string PortName { get { return this["PortName"]; } }
        public string Mode { get { return this["Mode"]; } }

        string FilePath { get { return Path.Combine(UsbBus.Folder, Name + ".dev"); } }

        /// <summary>Path of a file kept beside the record (firmware images written by the tools).</summary>
        public string DataFile(string suffix) { return Path.Combine(UsbBus.Folder, Name + "." + suffix); }

        public static UsbDevice Load(string name)
        {
            var d = new UsbDevice { Name = name };
            try
            {
                foreach (string line in File.ReadAllLines(d.FilePath))
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0) d.Values[line.Substring(0, eq)] = line.Substring(eq + 1);
                }
            }
            catch (IOException) { return null; }
            catch (UnauthorizedAccessException) { return null; }
            return d;
        }

        public void Save()
        {
            Directory.CreateDirectory(UsbBus.Folder);
            string tmp = FilePath + "." + Guid.NewGuid().ToString("N");
            File.WriteAllLines(tmp, Values.Select(kv => kv.Key + "=" + kv.Value));
            if (File.Exists(FilePath)) File.Replace(tmp, FilePath, null);
            else File.Move(tmp, FilePath);
        }

        public void Remove()
        {
            foreach (string f in Directory.GetFiles(UsbBus.Folder, Name + ".*"))
                File.Delete(f);
        }

        /// <summary>Re-enumerates the device in another mode: the hardware id and the serial port follow the mode.</summary>
        public void SetMode(string mode)
        {
            this["Mode"] = mode;
            switch (mode)
            {
                case "AtmelDFU": this["HardwareId"] = UsbBus.AtmelDfuId; break;
                case "CSR": this["HardwareId"] = UsbBus.CsrDfuId; break;
                case "NxpDFU": this["HardwareId"] = UsbBus.NxpDfuId; break;
                default: this["HardwareId"] = this["CdcId"]; break;
            }
            this["PortName"] = mode == "CDC" || mode == "AtmelDFU" || mode == "DspDFU" ? this["CdcPort"] : "";
            Save();
        }

        /// <summary>Waits up to ms for a device with this hardware id (the tools poll like the real programs do).</summary>
        public static UsbDevice WaitFor(string hardwareId, int ms)
        {
            for (int t = 0; ; t += 100)
            {
                UsbDevice d = UsbBus.Find(hardwareId);
                if (d != null || t >= ms) return d;
                System.Threading.Thread.Sleep(100);
            }
        }
    }
}
