// Stand-in for a USB CDC accessory (the device itself can't be had here). It sits on one end of a
// serial pty pair, answers the tool's request frames from its own state (version and checksum,
// access, codeplug, audio profiles, log, identify, legacy flash block transfer with chained CRC) and
// shows its mode changes in the USB device list (FlashTools.UsbBus) that the detection functions read.
// The stand-in radio (stubs/RadioPeer) carries an accessory's frames to one made without a port.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Threading;
using accyUtils;
using FlashTools;
using rs232;

namespace AccessorySim
{
    public class Accessory : IDisposable
    {
        public enum Faults { None, LeadingJunk, BadCrc, ShortFrame }

        public readonly string Name, HostPort;
        public string Version = "R01.02.03_A1";
        public Dictionary<ushort, byte[]> Codeplug = new Dictionary<ushort, byte[]>
        {
            { 1, new byte[] { 0, 0, 0, 5 } }, { 2, new byte[] { 0, 0, 0, 1 } }, { 3, new byte[] { 0, 0, 0, 0x64 } },
            { 4, new byte[] { 0x00, 0x11, 0x22, 0x33 } }
        };
        public byte AudioProfile = 2;
        public readonly byte[] CustomMemory = Enumerable.Repeat((byte)0xFF, 0x10000 - CUSTOM_BASE).ToArray();
        public byte[] Log = Encoding.ASCII.GetBytes(string.Concat(Enumerable.Range(1, 20).Select(i => "event " + i.ToString("D3") + ": power on\n")));
        public readonly List<string> IdentifiedLeds = new List<string>();
        public bool TestMode;
        public byte Access;
        public Faults Fault = Faults.None;
        public byte RtModel = 2, ChannelKnob = 1;
        /// <summary>Bootloader the DFU request starts: "AtmelDFU" (serial block transfer or the Atmel tool) or "NxpDFU" (radio flashing library).</summary>
        public string DfuMode = "AtmelDFU";

        const int CUSTOM_BASE = 0xF600;
        const byte AUDIO_SENS = (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_SENS, AUDIO_CUSTOM = (byte)AccyUtils.TestCommands.AudioSetting.AUDIO_CUSTOM;

        readonly rs232Device link;
        readonly Action<byte[]> send;
        readonly UsbDevice record;
        readonly List<byte> rx = new List<byte>();
        readonly List<byte> image = new List<byte>(), block = new List<byte>();
        int rawRemaining;
        bool blockOpen;
        ushort chainCrc;

        /// <param name="devicePort">this end of the pty pair</param>
        /// <param name="hostPort">the end the tool opens (shown as the device's COM port)</param>
        public Accessory(string devicePort, string hostPort, string name = "accy1", string hardwareId = "VID_0CAD&PID_1234", string revision = "0100")
        {
            Name = name;
            HostPort = hostPort;
            link = new rs232Device(new DeviceConfig { PortName = devicePort });
            send = link.writeData;
            link.dataReceivedEvent += (s, e) =>
            {
                SerialPort sp = (SerialPort)s;
                byte[] data = new byte[sp.BytesToRead];
                sp.Read(data, 0, data.Length);
                lock (rx) Receive(data);
            };
            record = new UsbDevice { Name = name };
            record["CdcId"] = hardwareId;
            record["CdcPort"] = hostPort;
            record["Revision"] = revision;
            record["Languages"] = "0001,0004";
            record["HostInterface"] = "USB";
            record["Version"] = "1.2.3";
        }

        /// <summary>An accessory reached through a radio: the radio hands it each request frame (Receive) and carries its replies (send).</summary>
        public Accessory(string name, Action<byte[]> send)
        {
            Name = name;
            this.send = send;
            record = new UsbDevice { Name = name };
        }

        public string Mode { get { return Reload()["Mode"]; } }

        public byte[] FlashImage(string target)
        {
            string f = record.DataFile(target + ".bin");
            return File.Exists(f) ? File.ReadAllBytes(f) : null;
        }

        public void Start()
        {
            link.openDevice();
            record.SetMode("CDC");
        }

        public void Dispose()
        {
            link?.closeDevice();
            try { record.Remove(); } catch (Exception) { }
        }

        UsbDevice Reload()
        {
            UsbDevice now = UsbDevice.Load(Name);
            if (now != null) record.Values = now.Values;
            return record;
        }

        /// <summary>Raw flash data first (up to the announced length or the tool's CRC request), then request
        /// frames: F8 00 a b c len16 payload CRC16; bad frames are skipped byte by byte.</summary>
        public void Receive(byte[] data)
        {
            rx.AddRange(data);
            while (rx.Count > 0)
            {
                if (rawRemaining > 0)
                {
                    int n = Math.Min(rawRemaining, rx.Count), end = CrcRequestAt(n);
                    block.AddRange(rx.Take(end));
                    rx.RemoveRange(0, end);
                    rawRemaining -= end;
                    if (end == n) continue;
                    if (rx.Count < CRC_REQUEST_LENGTH) break; // may be the CRC request: wait for the rest
                    rawRemaining = 0;                          // the CRC request ends a short block
                    continue;
                }
                if (rx[0] != AccyUtils.FRAME_START || (rx.Count > 1 && rx[1] != 0)) { rx.RemoveAt(0); continue; }
                if (rx.Count < 7) break;
                int length = rx[5] << 8 | rx[6];
                if (rx.Count < 9 + length) break;
                byte[] frame = rx.Take(9 + length).ToArray();
                if (AccyUtils.CalculateCRC(frame, 7 + length, 0xFFFF) != (frame[7 + length] << 8 | frame[8 + length])) { rx.RemoveAt(0); continue; }
                rx.RemoveRange(0, frame.Length);
                if (length > 0)
                    Handle(frame[2], frame[4], frame.Skip(7).Take(length).ToArray());
            }
        }

        const int CRC_REQUEST_LENGTH = 13;

        /// <summary>Where the tool's block CRC request (a 13-byte frame, payload FD 04 crc16) starts among the first n
        /// bytes: n if nowhere, or the first possible start whose frame has not fully arrived.</summary>
        int CrcRequestAt(int n)
        {
            for (int i = 0; i < n; i++)
            {
                if (rx[i] != AccyUtils.FRAME_START) continue;
                if (rx.Count - i < CRC_REQUEST_LENGTH) return i;
                byte[] f = rx.Skip(i).Take(CRC_REQUEST_LENGTH).ToArray();
                if (f[1] == 0 && f[5] == 0 && f[6] == 4 && f[7] == 0xFD && f[8] == 4 &&
                    AccyUtils.CalculateCRC(f, 11, 0xFFFF) == U16(f, 11))
                    return i;
            }
            return n;
        }

        void Reply(byte type, params byte[] payload)
        {
            byte[] frame = new byte[10 + payload.Length];
            AccyUtils.writeByte(frame, 0, AccyUtils.FRAME_START);
            AccyUtils.writeByte(frame, 2, type);
            AccyUtils.writeUInt16(frame, 6, (ushort)payload.Length);
            AccyUtils.copyByteArr(frame, 8, payload, 0, payload.Length);
            AccyUtils.writeUInt16(frame, 8 + payload.Length, AccyUtils.CalculateCRC(frame, 8 + payload.Length, 0xFFFF));
            if (Fault == Faults.BadCrc) frame[frame.Length - 1] ^= 0x5A;
            if (Fault == Faults.ShortFrame) frame = frame.Take(frame.Length - 3).ToArray();
            if (Fault == Faults.LeadingJunk) frame = new byte[] { 0x00, 0x13, 0xF8, 0x42 }.Concat(frame).ToArray();
            send(frame);
        }

        static byte[] Cat(params object[] parts)
        {
            return parts.SelectMany(p => p is byte[] ? (byte[])p : p is ushort ? new[] { (byte)((ushort)p >> 8), (byte)(ushort)p } : new[] { (byte)(int)p }).ToArray();
        }

        static ushort U16(byte[] p, int at) { return (ushort)(p[at] << 8 | p[at + 1]); }

        void Handle(byte group, byte version, byte[] p)
        {
            Reload();
            byte cmd = p[0];
            switch (cmd)
            {
                case 0x01: TestMode = true; break;
                case 0x02: Reply(0, 0xC1); ChangeMode(DfuMode); break;
                case 0x03: Reply(0, 0xC1); ChangeMode("CSR"); break;
                case 0x08: Reply(0, 0xC1); ChangeMode("DspDFU"); break;
                case 0x0B: lock (IdentifiedLeds) IdentifiedLeds.Add(Encoding.ASCII.GetString(p, 2, p.Length - 2)); break;
                case 0x0F: Reply(0, 0x0F, RtModel, ChannelKnob); break;
                case 0x42:
                    byte[] text = Encoding.ASCII.GetBytes(Version);
                    Reply(0, Cat(0xC2, text.Length, text));
                    break;
                case 0x06:
                    // Firmware build checksum: CRC of the application image (or of the version text before any flash).
                    byte[] img = FlashImage("atmel") ?? Encoding.ASCII.GetBytes(Version);
                    ushort cs = AccyUtils.CalculateCRC(img, img.Length, 0);
                    Reply(0, Cat(0x86, new byte[5], 2, cs)); // upgrade layout: length at [6]
                    Reply(0, Cat(0xC2, 2, cs));              // information layout: length at [1]
                    break;
                case 0x81:
                    string password = Encoding.ASCII.GetString(p, 3, Math.Min(p[2], p.Length - 3));
                    bool ok = (p[1] == 1 && password == "Factory") || (p[1] == 3 && password == "Public");
                    Access = ok ? p[1] : (byte)0;
                    Reply(ok ? (byte)0 : (byte)1, 0x81);
                    break;
                case 0x04: if (Granted(cmd)) ReadCodeplug(version, p); break;
                case 0x05: if (Granted(cmd)) { WriteCodeplug(version, p); Reply(0, 0x85); } break;
                case 0x07:
                    // The log area answers at the length asked: erased (0xFF) past what was logged.
                    uint offset = (uint)(U16(p, 1) << 16 | U16(p, 3));
                    ushort count = U16(p, 5);
                    byte[] area = Log.Skip((int)Math.Min(offset, int.MaxValue)).Concat(Enumerable.Repeat((byte)0xFF, count)).Take(count).ToArray();
                    Reply(0, Cat(0x87, p.Skip(1).Take(4).ToArray(), count, area));
                    break;
                case AUDIO_SENS: if (Granted(cmd)) AudioProfileCommand(p); break;
                case AUDIO_CUSTOM: if (Granted(cmd)) CustomAudio(p); break;
                case 0xFD: Flash(p); break;
            }
        }

        bool Granted(byte cmd)
        {
            if (Access == 0) Reply(1, cmd);
            return Access != 0;
        }

        void ChangeMode(string mode)
        {
            Access = 0;
            record.SetMode(mode);
        }

        void ReadCodeplug(byte version, byte[] p)
        {
            if (version == 1)
            {
                ushort index = U16(p, 1);
                byte[] data = Codeplug.ContainsKey(index) ? Codeplug[index] : new byte[0];
                Reply(0, Cat(0x84, index, (ushort)data.Length, data));
            }
            else
                Reply(0, Cat(0x84, Codeplug.Where(kv => kv.Key < 0xFF)
                                           .SelectMany(kv => Cat((int)kv.Key, kv.Value.Concat(new byte[4]).Take(4).ToArray())).ToArray()));
        }

        void WriteCodeplug(byte version, byte[] p)
        {
            if (version == 1)
                Codeplug[U16(p, 1)] = p.Skip(5).Take(U16(p, 3)).ToArray();
            else
                for (int at = 1; at + 5 <= p.Length; at += 5)
                    if (p[at] != 0xFF) Codeplug[p[at]] = p.Skip(at + 1).Take(4).ToArray();
        }

        bool CustomInUse { get { return CustomMemory.Skip(8).Take(4).Any(b => b != 0xFF); } }

        void AudioProfileCommand(byte[] p)
        {
            if (p.Length > 2 && p[1] == 1)
            {
                if (!CustomInUse) AudioProfile = p[2];
                Reply(CustomInUse ? (byte)12 : (byte)0, AUDIO_SENS, 1, p[2]);
            }
            else
                Reply(0, AUDIO_SENS, 0, CustomInUse ? (byte)0xFF : AudioProfile);
        }

        void CustomAudio(byte[] p)
        {
            ushort address = U16(p, 1);
            int n = Math.Min(p.Length - 5, 0x10000 - address);
            bool ok = address >= CUSTOM_BASE && n >= 0;
            if (ok) Array.Copy(p, 5, CustomMemory, address - CUSTOM_BASE, n);
            Reply(ok ? (byte)0 : (byte)1, p.Take(5).ToArray());
        }

        /// <summary>Legacy flash: FD 03 announces a block (offset, length) followed by raw bytes, FD 04 carries the
        /// block CRC chained from the previous block (seed 0), FD 02 ends the transfer and restarts the device;
        /// while an announced block is unconfirmed, FD 02 fails, keeping what was confirmed, and the device stays in DFU mode.</summary>
        void Flash(byte[] p)
        {
            string mode = record.Mode;
            if (mode != "AtmelDFU" && mode != "DspDFU") { Reply(0, 0xFD, 1); return; }
            switch (p[1])
            {
                case 3:
                    uint offset = (uint)(U16(p, 2) << 16 | U16(p, 4));
                    if (offset == 0) { image.Clear(); chainCrc = 0; }
                    if (offset != image.Count) { Reply(0, 0xFD, 1); return; }
                    block.Clear();
                    rawRemaining = U16(p, 6);
                    blockOpen = true;
                    Reply(0, 0xFD, 0);
                    break;
                case 4:
                    ushort crc = AccyUtils.CalculateCRC(block.ToArray(), block.Count, chainCrc);
                    bool good = crc == U16(p, 2);
                    if (good) { image.AddRange(block); chainCrc = crc; blockOpen = false; }
                    block.Clear();
                    rawRemaining = 0;
                    Reply(0, 0xFD, good ? (byte)0 : (byte)1);
                    break;
                case 2:
                    File.WriteAllBytes(record.DataFile(mode == "DspDFU" ? "dsp.bin" : "atmel.bin"), image.ToArray());
                    if (blockOpen) { Reply(0, 0xFD, 1); return; }
                    Reply(0, 0xFD, 0);
                    ChangeMode("CDC");
                    break;
            }
        }
    }
}
