// Request framing, CRC, buffer readers and the hex/string helpers of the accessory serial protocol.
// Host request: F8 00 | group | kind | version | len u16 | payload | CRC16 u16 (9 bytes + payload).
// Device reply: F8 00 | type | origin | opcode u16 | len u16 | payload | CRC16 u16.
// All big-endian; the CRC (CCITT polynomial 0x1021, seed 0xFFFF) covers everything before it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace accyUtils
{
    public static partial class AccyUtils
    {
        public const byte FRAME_START = 0xF8;

        public static ushort CalculateCRC(byte[] data, int length, ushort crc)
        {
            for (int i = 0; i < length; i++)
            {
                crc ^= (ushort)(data[i] << 8);
                for (int bit = 0; bit < 8; bit++)
                    crc = (crc & 0x8000) != 0 ? (ushort)((crc << 1) ^ 0x1021) : (ushort)(crc << 1);
            }
            return crc;
        }

        /// <summary>Fills request (9 + payload bytes): start, the three header bytes, payload length, payload, CRC.</summary>
        public static void ConstructACMPRequest(byte[] request, byte group, byte kind, byte version, byte[] payload)
        {
            writeByte(request, 0, FRAME_START);
            writeByte(request, 1, 0);
            writeByte(request, 2, group);
            writeByte(request, 3, kind);
            writeByte(request, 4, version);
            writeUInt16(request, 5, (ushort)payload.Length);
            copyByteArr(request, 7, payload, 0, payload.Length);
            writeUInt16(request, 7 + payload.Length, CalculateCRC(request, 7 + payload.Length, 0xFFFF));
        }

        // The readers return 0 and move index/length on, or -1 (nothing moved) when too few bytes remain.
        public static int buffer_peek_u8(byte[] buffer, ref int index, ref int length, ref byte value)
        {
            if (length < 1 || index >= buffer.Length) return -1;
            value = buffer[index];
            return 0;
        }

        public static int buffer_read_u8(byte[] buffer, ref int index, ref int length, ref byte value)
        {
            if (buffer_peek_u8(buffer, ref index, ref length, ref value) != 0) return -1;
            index++;
            length--;
            return 0;
        }

        public static int buffer_read_u16(byte[] buffer, ref int index, ref int length, ref ushort value)
        {
            if (length < 2 || index + 1 >= buffer.Length) return -1;
            value = (ushort)(buffer[index] << 8 | buffer[index + 1]);
            index += 2;
            length -= 2;
            return 0;
        }

        public static void copyByteArr(byte[] dest, int destOffset, byte[] src, int srcOffset, int count)
        {
            Buffer.BlockCopy(src, srcOffset, dest, destOffset, count);
        }

        public class BytesBuilder
        {
            readonly List<byte> bytes = new List<byte>();
            public void Add(byte[] data) { bytes.AddRange(data); }
            public byte[] GetBytes() { return bytes.ToArray(); }
            public void Clear() { bytes.Clear(); }
        }

        public static string ByteArrayToHexString(byte[] data)
        {
            if (data == null) return string.Empty;
            StringBuilder sb = new StringBuilder(data.Length * 2);
            foreach (byte b in data) sb.Append(b.ToString("X2"));
            return sb.ToString();
        }

        public static string ByteArrayToString(byte[] data)
        {
            return ByteArrayToString(data, 0, data.Length);
        }

        public static string ByteArrayToString(byte[] data, int offset, int count)
        {
            return new string(data.Skip(offset).Take(count).Select(b => (char)b).ToArray());
        }

        public static byte[] HexStringToByteArray(string hex)
        {
            hex = new string(hex.Where(ch => !char.IsWhiteSpace(ch)).ToArray());
            byte[] result = new byte[hex.Length / 2];
            for (int i = 0; i < result.Length; i++)
                result[i] = Convert.ToByte(hex.Substring(2 * i, 2), 16);
            return result;
        }

        public static byte[] StrToByteArray(string text)
        {
            return text.Select(ch => (byte)ch).ToArray();
        }

        /// <summary>"0011223344AA" becomes "00:11:22:33:44:AA".</summary>
        public static string MacWithColons(string mac)
        {
            return string.Join(":", Enumerable.Range(0, mac.Length / 2).Select(i => mac.Substring(2 * i, 2)));
        }

        /// <summary>
        /// Splits received bytes into the device's reply frames: bytes before a start byte are skipped,
        /// a frame is kept only when its CRC holds, and an incomplete frame waits for more bytes.
        /// </summary>
        internal class FrameReader
        {
            readonly List<byte> pending = new List<byte>();

            public List<byte[]> Add(byte[] data)
            {
                pending.AddRange(data);
                List<byte[]> frames = new List<byte[]>();
                while (pending.Count > 0)
                {
                    if (pending[0] != FRAME_START) { pending.RemoveAt(0); continue; }
                    if (pending.Count < 8) break;
                    if (pending[1] != 0) { pending.RemoveAt(0); continue; }
                    int length = pending[6] << 8 | pending[7];
                    if (pending.Count < 10 + length) break;
                    byte[] frame = pending.Take(10 + length).ToArray();
                    if (CalculateCRC(frame, 8 + length, 0xFFFF) == (frame[8 + length] << 8 | frame[9 + length]))
                    {
                        frames.Add(frame);
                        pending.RemoveRange(0, frame.Length);
                    }
                    else
                        pending.RemoveAt(0);
                }
                return frames;
            }
        }
    }
}
