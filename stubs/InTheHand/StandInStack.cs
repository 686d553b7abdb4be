// Stand-in for the Bluetooth stack: the radios this machine "sees" are named by the setting
// INTHEHAND_DEVICES, e.g. "00A0C9112233,Radio stand-in,127.0.0.1:5500" (';' between devices).
// With the setting absent or empty there is no stack.
using System;
using System.Collections.Generic;
using System.Net;
using InTheHand.Net;
using InTheHand.Net.Sockets;

namespace InTheHand.Net.Bluetooth.Factory
{
    public static class StandInStack
    {
        public const string Setting = "INTHEHAND_DEVICES";

        /// <summary>The configured devices with the loopback end point each one answers on.</summary>
        public static List<KeyValuePair<BluetoothDeviceInfo, IPEndPoint>> Devices()
        {
            var list = new List<KeyValuePair<BluetoothDeviceInfo, IPEndPoint>>();
            string value = Environment.GetEnvironmentVariable(Setting);
            if (string.IsNullOrWhiteSpace(value))
                throw new PlatformNotSupportedException("No supported Bluetooth protocol stack found.");
            foreach (string entry in value.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] f = entry.Split(',');
                string[] hostPort = f[2].Trim().Split(':');
                var info = new BluetoothDeviceInfo(BluetoothAddress.Parse(f[0]), f[1].Trim());
                list.Add(new KeyValuePair<BluetoothDeviceInfo, IPEndPoint>(info,
                    new IPEndPoint(IPAddress.Parse(hostPort[0]), int.Parse(hostPort[1]))));
            }
            return list;
        }
    }
}
