// Stand-ins for the Windows programs the accessory tool runs: the Atmel DFU programmer (batchisp),
// the BlueCore DFU wizard and the BlueCore persistent-store tool. Instead of talking USB they act on
// the accessory stand-in's record in the USB device list (UsbBus), which the stand-in reads back.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace FlashTools
{
    public static class BatchIsp
    {
        /// <summary>Programs an Intel HEX image into the device waiting in Atmel DFU mode, then starts the application.</summary>
        public static bool Program(string hexFile, string memSize, int timeoutMs)
        {
            UsbDevice dev = UsbDevice.WaitFor(UsbBus.AtmelDfuId, timeoutMs);
            byte[] image = ReadHex(hexFile, ParseSize(memSize));
            if (dev == null || image == null)
                return false;
            File.WriteAllBytes(dev.DataFile("atmel.bin"), image);
            dev.SetMode("CDC");
            return true;
        }

        /// <summary>DFU reset: leaves the Atmel bootloader and starts the application.</summary>
        public static bool Reset(int timeoutMs)
        {
            UsbDevice dev = UsbDevice.WaitFor(UsbBus.AtmelDfuId, timeoutMs);
            if (dev == null)
                return false;
            dev.SetMode("CDC");
            return true;
        }

        static int ParseSize(string memSize)
        {
            memSize = (memSize ?? "").Trim();
            if (memSize.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
                return int.Parse(memSize.Substring(2), NumberStyles.HexNumber);
            int n;
            return int.TryParse(memSize, out n) ? n : 0x10000;
        }

        /// <summary>Intel HEX to a flat image (0xFF where nothing is written); null when a record is bad or past memSize.</summary>
        static byte[] ReadHex(string path, int memSize)
        {
            if (!File.Exists(path))
                return null;
            byte[] mem = Enumerable.Repeat((byte)0xFF, memSize).ToArray();
            int top = 0, upper = 0;
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (line.Length == 0) continue;
                if (line[0] != ':' || line.Length < 11 || line.Length % 2 == 0) return null;
                byte[] rec = Enumerable.Range(0, (line.Length - 1) / 2)
                                       .Select(i => byte.Parse(line.Substring(1 + 2 * i, 2), NumberStyles.HexNumber)).ToArray();
                if (rec.Length != rec[0] + 5 || rec.Aggregate(0, (s, b) => s + b) % 256 != 0) return null;
                int addr = upper + (rec[1] << 8 | rec[2]);
                switch (rec[3])
                {
                    case 0:
                        if (addr + rec[0] > memSize) return null;
                        Array.Copy(rec, 4, mem, addr, rec[0]);
                        top = Math.Max(top, addr + rec[0]);
                        break;
                    case 1: return mem.Take(top).ToArray();
                    case 2: upper = (rec[4] << 8 | rec[5]) << 4; break;
                    case 4: upper = (rec[4] << 8 | rec[5]) << 16; break;
                }
            }
            return null; // no end-of-file record
        }
    }

    public static class DfuWizard
    {
        /// <summary>Writes a BlueCore image to the device in CSR mode; the device then restarts in its normal mode.</summary>
        public static bool Upgrade(string image, int timeoutMs)
        {
            UsbDevice dev = UsbDevice.WaitFor(UsbBus.CsrDfuId, timeoutMs);
            if (dev == null || !File.Exists(image) || new FileInfo(image).Length == 0)
                return false;
            File.Copy(image, dev.DataFile("csr.bin"), true);
            dev.SetMode("CDC");
            return true;
        }
    }

    public static class PsTool
    {
        /// <summary>Voice-prompt language codes kept in the BlueCore persistent store (4 hex digits each).</summary>
        public static List<string> ReadLanguages(int timeoutMs)
        {
            UsbDevice dev = UsbDevice.WaitFor(UsbBus.CsrDfuId, timeoutMs);
            if (dev == null)
                return null;
            return dev["Languages"].Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
        }

        public static bool SetHostInterface(string hostInterface, int timeoutMs)
        {
            UsbDevice dev = UsbDevice.WaitFor(UsbBus.CsrDfuId, timeoutMs);
            if (dev == null)
                return false;
            dev["HostInterface"] = hostInterface;
            dev.Save();
            return true;
        }

        /// <summary>Leaves CSR (pass-through) mode: the accessory comes back as its serial device.</summary>
        public static bool ExitCsrMode(int timeoutMs)
        {
            UsbDevice dev = UsbDevice.WaitFor(UsbBus.CsrDfuId, timeoutMs);
            if (dev == null)
                return false;
            dev.SetMode("CDC");
            return true;
        }
    }
}
