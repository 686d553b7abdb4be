// Stand-in for a two-way radio reached over Bluetooth SPP: a TCP loopback server that answers the
// AT commands (model name, XCMP mode), plays the XNL master (checks the device's encrypted key with
// its own TEA, assigns an address, sends a sysmap naming one accessory), runs the XCMP device-init
// handshake and answers version-info and radio-status requests from its own state. Accessory
// commands wrapped in XCMP 0xB41D go to the accessory stand-in (stubs/AccessorySim) behind it, and
// its replies come back wrapped the same way.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace RadioPeer
{
    public class StandInRadio
    {
        public const ushort MasterAddress = 0x0001, AccessoryAddress = 0x0200;
        public const byte AccessoryDeviceType = 0x09;

        public string Model = "APX NIBBLER+XCMP";
        public bool RequireAck;
        // version type / status condition -> value (defaults: the types and conditions 005 asks for)
        public Dictionary<byte, string> Versions = new Dictionary<byte, string> { { 0x00, "R01.02.03" }, { 0x41, "APX stand-in" } };
        public Dictionary<byte, string> AccessoryVersions = new Dictionary<byte, string> { { 0x00, "A01.00.00" }, { 0x41, "AC01 stand-in" }, { 0x42, "AS0001" } };
        public Dictionary<byte, byte[]> Status = new Dictionary<byte, byte[]> { { 0x0B, Encoding.ASCII.GetBytes("RS0001") }, { 0x1A, new byte[] { 0x4B } } };
        public Action<string> Log = s => { };
        /// <summary>The accessory at AccessoryAddress.</summary>
        public readonly AccessorySim.Accessory Accessory;

        /// <summary>Address given to the last device that connected (0 before), and its XCMP device-init STATUS payload.</summary>
        public ushort DeviceAddress { get; private set; }
        public byte[] DeviceInitStatus { get; private set; }
        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        private readonly TcpListener listener;
        private readonly Random random = new Random();
        private Stream link;
        private bool xnlMode;
        private uint[] nonce = new uint[2];
        private ushort tempAddress = 0xFFF0, nextAddress = 0x0101;
        private byte txFlag, txCounter;
        private readonly List<byte[]> accessoryReplies = new List<byte[]>();

        public StandInRadio(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            Accessory = new AccessorySim.Accessory("radio-accessory", accessoryReplies.Add);
        }

        public void Start()
        {
            listener.Start();
            new Thread(() =>
            {
                try { while (true) Serve(listener.AcceptTcpClient()); }
                catch (Exception) { } // listener stopped
            }) { IsBackground = true }.Start();
        }

        public void Stop() { listener.Stop(); }

        /// <summary>Closes the link to the connected device (the radio "switches off").</summary>
        public void Drop() { link?.Close(); }

        /// <summary>XNL frame: opcode, protocol id, flags, destination, source, transaction id, payload length, payload (big-endian).</summary>
        public static byte[] Frame(ushort opcode, byte protocol, byte flags, ushort dest, ushort src, ushort txid, params byte[] payload)
        {
            var f = new List<byte>();
            foreach (ushort w in new[] { opcode, (ushort)(protocol << 8 | flags), dest, src, txid, (ushort)payload.Length })
                f.AddRange(new[] { (byte)(w >> 8), (byte)w });
            f.AddRange(payload);
            return f.ToArray();
        }

        /// <summary>The XNL key check: 32 TEA rounds over the two nonce words.</summary>
        public static uint[] Tea(uint v0, uint v1)
        {
            uint sum = 0;
            uint[] k = { 0x5A96301D, 0x0CF2AA55, 0xBF936CC6, 0xBD5ECD5B };
            for (int i = 0; i < 32; i++)
            {
                sum += 0x790AB771;
                v0 += ((v1 << 4) + k[0]) ^ (v1 + sum) ^ ((v1 >> 5) + k[1]);
                v1 += ((v0 << 4) + k[2]) ^ (v0 + sum) ^ ((v0 >> 5) + k[3]);
            }
            return new[] { v0, v1 };
        }

        private void Serve(TcpClient client)
        {
            Log("link up");
            xnlMode = false;
            var pending = new List<byte>();
            var buf = new byte[1024];
            try
            {
                link = client.GetStream();
                int n;
                while ((n = link.Read(buf, 0, buf.Length)) > 0)
                {
                    pending.AddRange(buf.Take(n));
                    if (!xnlMode)
                        AtCommands(pending);
                    while (xnlMode && pending.Count >= 12 && pending.Count >= 12 + (pending[10] << 8 | pending[11]))
                    {
                        int size = 12 + (pending[10] << 8 | pending[11]);
                        XnlFrame(pending.Take(size).ToArray());
                        pending.RemoveRange(0, size);
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            client.Close();
            Log("link down");
        }

        private void Send(byte[] data)
        {
            lock (listener)
            {
                link.Write(data, 0, data.Length);
                Thread.Sleep(50); // one chunk per read on the device side
            }
        }

        private void AtCommands(List<byte> pending)
        {
            string text = Encoding.ASCII.GetString(pending.ToArray());
            int end = text.IndexOfAny(new[] { '\r', '\n' });
            if (end < 0) return;
            pending.RemoveRange(0, end + 1);
            string command = text.Substring(0, end).Trim().ToUpperInvariant();
            if (command.Length == 0) return;
            Log("AT: " + command);
            if (command.Contains("CGMM"))
                Send(Encoding.ASCII.GetBytes("\r\n" + Model + "\r\n"));
            else
                Send(Encoding.ASCII.GetBytes("\r\nOK\r\n"));
            if (command.StartsWith("AT") && command.Contains("XCMP"))
            {
                xnlMode = true;
                pending.Clear();
                MasterStatus();
            }
        }

        private void MasterStatus()
        {
            DeviceAddress = 0;
            Send(Frame(0x0002, 0, 0, 0, MasterAddress, 0, 0x00, 0x01, (byte)(MasterAddress >> 8), (byte)MasterAddress, 0x00));
        }

        private void XnlFrame(byte[] f)
        {
            ushort opcode = (ushort)(f[0] << 8 | f[1]), src = (ushort)(f[6] << 8 | f[7]), txid = (ushort)(f[8] << 8 | f[9]);
            byte[] payload = f.Skip(12).ToArray();
            Log(string.Format("XNL rx {0:X4} from {1:X4}: {2}", opcode, src, BitConverter.ToString(payload)));
            switch (opcode)
            {
                case 0x0003: // master query
                    MasterStatus();
                    break;
                case 0x0004: // key request: a fresh nonce for a temporary address
                    var n = new byte[8];
                    random.NextBytes(n);
                    nonce = new[] { (uint)(n[0] << 24 | n[1] << 16 | n[2] << 8 | n[3]), (uint)(n[4] << 24 | n[5] << 16 | n[6] << 8 | n[7]) };
                    tempAddress = (ushort)(0xFFF0 | (tempAddress + 1) & 0x000F);
                    Send(Frame(0x0005, 0, 0, 0, MasterAddress, 0, Bytes(tempAddress).Concat(Bytes(nonce[0])).Concat(Bytes(nonce[1])).ToArray()));
                    break;
                case 0x0006: // connection request with the encrypted nonce
                    uint[] expected = Tea(nonce[0], nonce[1]);
                    bool ok = payload.Length == 12 && payload.Skip(4).SequenceEqual(Bytes(expected[0]).Concat(Bytes(expected[1])));
                    ushort address = ok ? nextAddress++ : (ushort)0;
                    byte txBase = (byte)(address & 0xFF);
                    Log(ok ? string.Format("key accepted, address {0:X4}", address) : "key rejected");
                    var reply = new List<byte> { (byte)(ok ? 1 : 0), txBase };
                    reply.AddRange(Bytes(address));
                    reply.AddRange(Bytes((ushort)(AccessoryDeviceType << 8 | 2))); // logical id, then the key as received
                    reply.AddRange(payload.Skip(4).Concat(new byte[8]).Take(8));
                    Send(Frame(0x0007, 0, (byte)(RequireAck ? 0 : 8), src, MasterAddress, 0, reply.ToArray()));
                    if (!ok) break;
                    DeviceAddress = address;
                    Send(Frame(0x0009, 0, 0, 0, MasterAddress, 0, Sysmap()));
                    // XCMP device-init STATUS of the radio: version 1, type STATUS, device type 1, no errors, speaker attribute
                    Data(MasterAddress, NewTxid(), 0xB4, 0x00, 0, 0, 0, 1, 0x00, 0x01, 0, 0, 2, 0x03, 0x01);
                    break;
                case 0x000B:
                    if (RequireAck)
                        Send(Frame(0x000C, 2, f[3], src, MasterAddress, txid));
                    Xcmp((ushort)(f[4] << 8 | f[5]), txid, payload);
                    break;
            }
        }

        private byte[] Sysmap()
        {
            var map = new List<byte>(Bytes((ushort)2));
            map.AddRange(Bytes((ushort)(AccessoryDeviceType << 8 | 1)).Concat(Bytes(AccessoryAddress)).Concat(new byte[] { 0 }));
            map.AddRange(Bytes((ushort)(AccessoryDeviceType << 8 | 2)).Concat(Bytes(DeviceAddress)).Concat(new byte[] { 0 }));
            return map.ToArray();
        }

        private void Xcmp(ushort dest, ushort txid, byte[] p)
        {
            if (p.Length < 2) return;
            ushort opcode = (ushort)(p[0] << 8 | p[1]);
            ushort from = dest == AccessoryAddress ? AccessoryAddress : MasterAddress;
            byte[] reply = { (byte)(p[0] | 0x80), p[1] };
            if (opcode == 0xB400 && p.Length > 6 && p[6] == 0) // device-init STATUS of the device: answer COMPLETE
            {
                DeviceInitStatus = p;
                Data(MasterAddress, NewTxid(), 0xB4, 0x00, 0, 0, 0, 1, 0x01);
            }
            else if (opcode == 0x000F && p.Length > 2) // version info
            {
                var table = from == AccessoryAddress ? AccessoryVersions : Versions;
                Data(from, txid, table.TryGetValue(p[2], out string text)
                    ? reply.Concat(new byte[] { 0 }).Concat(Encoding.ASCII.GetBytes(text)).ToArray()
                    : reply.Concat(new byte[] { 0x04 }).ToArray());
            }
            else if (opcode == 0x000E && p.Length > 2) // radio status
            {
                Data(from, txid, Status.TryGetValue(p[2], out byte[] value)
                    ? reply.Concat(new byte[] { 0, p[2] }).Concat(value).ToArray()
                    : reply.Concat(new byte[] { 0x04, p[2] }).ToArray());
            }
            else if (opcode == 0xB41D && from == AccessoryAddress && p.Length > 6) // accessory command: 0xB41D, 2 bytes, length, frame
            {
                accessoryReplies.Clear();
                Accessory.Receive(p.Skip(6).ToArray());
                foreach (byte[] frame in accessoryReplies)
                    Data(from, txid, p.Take(4).Concat(Bytes((ushort)frame.Length)).Concat(frame).ToArray());
            }
            else if ((opcode & 0xF000) == 0) // other requests: unsupported
                Data(from, txid, reply.Concat(new byte[] { 0x03 }).ToArray());
        }

        private ushort NewTxid() { return (ushort)(0xFF00 | txCounter++); }

        private void Data(ushort from, ushort txid, params byte[] xcmp)
        {
            Send(Frame(0x000B, 1, txFlag, DeviceAddress, from, txid, xcmp));
            txFlag = (byte)((txFlag + 1) & 7);
        }

        private static byte[] Bytes(ushort v) { return new[] { (byte)(v >> 8), (byte)v }; }
        private static byte[] Bytes(uint v) { return new[] { (byte)(v >> 24), (byte)(v >> 16), (byte)(v >> 8), (byte)v }; }
    }
}
