// Big-endian byte writers of the accessory helper library (used by 004, 005 and the stand-ins).
namespace accyUtils
{
    public static partial class AccyUtils
    {
        public static void writeByte(byte[] buffer, int offset, byte value) { buffer[offset] = value; }
        /// <summary>
        /// The uint overloads cast to int and forward, so both take the same path.
        /// </summary>
        public static void writeByte(byte[] buffer, uint offset, byte value) { writeByte(buffer, (int)offset, value); }

        /// <summary>
        /// High byte first: 0x1234 at offset 4 gives buffer[4] = 0x12 and buffer[5] = 0x34.
        /// </summary>
        public static void writeUInt16(byte[] buffer, int offset, ushort value)
        {
            buffer[offset] = (byte)(value >> 8);
            buffer[offset + 1] = (byte)value;
        }
        public static void writeUInt16(byte[] buffer, uint offset, ushort value) { writeUInt16(buffer, (int)offset, value); }

        public static void writeUInt32(byte[] buffer, int offset, uint value)
        {
            // Upper half first through writeUInt16, so 0x00010080 fills four bytes as 00 01 00 80.
            writeUInt16(buffer, offset, (ushort)(value >> 16));
            writeUInt16(buffer, offset + 2, (ushort)value);
        }
        public static void writeUInt32(byte[] buffer, uint offset, uint value) { writeUInt32(buffer, (int)offset, value); }
    }
}
