// Stand-in for the native HID DFU library (QCC3095 firmware over USB HID). It finds the device by
// vendor/product id in the USB device list (UsbBus) and writes the image beside its record.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using FlashTools;

namespace HidDfuAPI
{
    public static class HidDfu_BlueSuite4_0_11
    {
        static UsbDevice connected;
        static int progress;
        static int result;
        static IntPtr lastError = IntPtr.Zero;

        static int Fail(string message)
        {
            if (lastError != IntPtr.Zero) Marshal.FreeHGlobal(lastError);
            lastError = Marshal.StringToHGlobalAnsi(message);
            return 1;
        }

        public static int hidDfuConnect(ushort rig_vid, ushort rig_pid, ushort rig_index, ushort rig_usage, out ushort rig_progress)
        {
            connected = UsbBus.Find(string.Format("VID_{0:X4}&PID_{1:X4}", rig_vid, rig_pid));
            rig_progress = connected == null ? (ushort)0 : rig_pid;
            return connected == null ? Fail("No HID DFU device found") : 0;
        }

        public static IntPtr hidDfuGetLastError() { return lastError; }

        /// <summary>Firmware versions as "major,minor,build;". A null buffer only reports the length.</summary>
        public static int hidDfuGetFirmwareVersions(StringBuilder buf, out ushort len, int flags)
        {
            string v = connected == null ? "" : connected["Version"].Replace('.', ',') + ";";
            len = (ushort)(v.Length + 1);
            if (connected == null) return Fail("Not connected");
            if (buf != null) buf.Clear().Append(v);
            return 0;
        }

        public static int hidDfuDisconnect() { connected = null; return 0; }

        public static int hidDfuUpgradeBin(string path)
        {
            if (connected == null) return Fail("Not connected");
            if (!File.Exists(path) || new FileInfo(path).Length == 0) return Fail("Cannot read " + path);
            File.Copy(path, connected.DataFile("qcc.bin"), true);
            progress = 0;
            result = 0;
            return 0;
        }

        /// <summary>Each poll moves the transfer on by a tenth.</summary>
        public static byte hidDfuGetProgress()
        {
            progress = Math.Min(100, progress + 10);
            return (byte)progress;
        }

        public static int hidDfuGetResult() { return result; }
    }
}
