// Stand-in for the 32feet InTheHand Bluetooth types that 005 and 006 call (see StandInStack.cs).
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using InTheHand.Net.Bluetooth;
using InTheHand.Net.Bluetooth.Factory;

namespace InTheHand.Net
{
    /// <summary>A 48-bit device address; ToString gives 12 hex digits without separators.</summary>
    public sealed class BluetoothAddress
    {
        private readonly ulong value;

        public BluetoothAddress(ulong value) { this.value = value & 0xFFFFFFFFFFFFUL; }

        public static BluetoothAddress Parse(string text)
        {
            return new BluetoothAddress(ulong.Parse(text.Trim().Replace(":", ""), NumberStyles.HexNumber));
        }

        public override string ToString() { return value.ToString("X12"); }
        public override bool Equals(object obj) { return obj is BluetoothAddress a && a.value == value; }
        public override int GetHashCode() { return value.GetHashCode(); }
    }
}

namespace InTheHand.Net.Sockets
{
    public class BluetoothDeviceInfo
    {
        internal BluetoothDeviceInfo(BluetoothAddress address, string name) { DeviceAddress = address; DeviceName = name; }

        public BluetoothAddress DeviceAddress { get; }
        public string DeviceName { get; }
        public override bool Equals(object obj) { return obj is BluetoothDeviceInfo d && d.DeviceAddress.Equals(DeviceAddress); }
        public override int GetHashCode() { return DeviceAddress.GetHashCode(); }
    }

    /// <summary>An RFCOMM client; the stand-in's link is a TCP connection to the device's loopback end point.</summary>
    public class BluetoothClient : IDisposable
    {
        private TcpClient tcp;

        public BluetoothClient() { StandInStack.Devices(); }

        public bool Connected { get { return tcp != null && tcp.Connected; } }

        /// <summary>Every configured device is in range (and so remembered and discoverable); at most maxDevices.</summary>
        public BluetoothDeviceInfo[] DiscoverDevices(int maxDevices, bool authenticated, bool remembered, bool unknown, bool discoverableOnly)
        {
            return StandInStack.Devices().Select(d => d.Key).Take(maxDevices).ToArray();
        }

        public void Connect(BluetoothAddress address, Guid service)
        {
            var device = StandInStack.Devices().FirstOrDefault(d => d.Key.DeviceAddress.Equals(address));
            if (device.Value == null)
                throw new SocketException(10049); // not available
            tcp = new TcpClient();
            tcp.Connect(device.Value);
        }

        public Stream GetStream() { return tcp.GetStream(); }

        public void Dispose()
        {
            if (tcp != null) tcp.Close();
            tcp = null;
        }
    }
}

namespace InTheHand.Net.Bluetooth
{
    public enum BluetoothAuthenticationMethod { NumericComparison }

    public class BluetoothWin32AuthenticationEventArgs : EventArgs
    {
        public BluetoothAuthenticationMethod AuthenticationMethod { get; internal set; }
        public InTheHand.Net.Sockets.BluetoothDeviceInfo Device { get; internal set; }
        public string NumberOrPasskeyAsString { get; internal set; }
        public bool Confirm { get; set; }
    }

    /// <summary>Holds the pairing handler while alive; loopback links need no pairing, so it is never raised.</summary>
    public class BluetoothWin32Authentication : IDisposable
    {
        private EventHandler<BluetoothWin32AuthenticationEventArgs> handler;

        public BluetoothWin32Authentication(EventHandler<BluetoothWin32AuthenticationEventArgs> handler) { this.handler = handler; }

        public void Dispose() { handler = null; }
    }
}
