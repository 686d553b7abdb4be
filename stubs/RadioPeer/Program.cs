// Stand-in radio program: RadioPeer [port]; settings RADIO_PEER_PORT (default 5500), RADIO_PEER_MODEL,
// RADIO_PEER_ACK=1 (the device must ACK data messages), RADIO_PEER_VERSIONS / RADIO_PEER_ACCY_VERSIONS
// ("00=R01.02.03;41=APX": version type = text) and RADIO_PEER_STATUS ("1A=4B": condition = hex bytes).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace RadioPeer
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            // Unlike a real radio, which gets its identity from firmware, this one listens on a
            // loopback TCP port and takes its model, versions and status from settings.
            string port = args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("RADIO_PEER_PORT") ?? "5500";
            var radio = new StandInRadio(int.Parse(port)) { Log = s => Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff ") + s) };
            radio.Model = Environment.GetEnvironmentVariable("RADIO_PEER_MODEL") ?? radio.Model;
            radio.RequireAck = Environment.GetEnvironmentVariable("RADIO_PEER_ACK") == "1";
            foreach (var (key, table) in new[] { ("RADIO_PEER_VERSIONS", radio.Versions), ("RADIO_PEER_ACCY_VERSIONS", radio.AccessoryVersions) })
                foreach (var e in Entries(key))
                    table[e.Key] = e.Value;
            foreach (var e in Entries("RADIO_PEER_STATUS"))
                radio.Status[e.Key] = Enumerable.Range(0, e.Value.Length / 2).Select(i => Convert.ToByte(e.Value.Substring(2 * i, 2), 16)).ToArray();
            radio.Start();
            Console.WriteLine("Stand-in radio listening on 127.0.0.1:" + radio.Port);
            Thread.Sleep(Timeout.Infinite);
        }

        private static KeyValuePair<byte, string>[] Entries(string setting)
        {
            return (Environment.GetEnvironmentVariable(setting) ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(e => e.Split('=')).Select(kv => new KeyValuePair<byte, string>(Convert.ToByte(kv[0], 16), kv[1])).ToArray();
        }
    }
}
