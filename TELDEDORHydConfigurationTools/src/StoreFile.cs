using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// The binary store format: the values of one store, one file per store in a binary folder
    /// ("store_&lt;device&gt;_&lt;store id, 4 hex digits&gt;.bin"). Little-endian:
    /// the magic "HSTR", u16 format version (1), u16 device id, u16 store id, u32 value count, then
    /// per value the subsystem name, i32 PSID, index text ("" or "1.3") and HTF value text, each text
    /// being a 7-bit-encoded length and UTF-8 bytes (BinaryWriter strings).
    /// </summary>
    internal static class StoreFile
    {
        internal const string Extension = ".bin";
        private const string Magic = "HSTR";
        private const ushort Version = 1;

        internal static string FileName(Store store)
        {
            return string.Format(CultureInfo.InvariantCulture, "store_{0}_{1:X4}{2}", store.DeviceId, store.StoreId, Extension);
        }

        internal static void Write(Stream stream, ushort device, ushort store, ICollection<KeyValuePair<WorkspaceKey, string>> values)
        {
            BinaryWriter writer = new BinaryWriter(stream, Encoding.UTF8);
            writer.Write(Encoding.ASCII.GetBytes(Magic));
            writer.Write(Version);
            writer.Write(device);
            writer.Write(store);
            writer.Write((uint)values.Count);
            foreach (KeyValuePair<WorkspaceKey, string> value in values)
            {
                writer.Write(value.Key.Subsystem);
                writer.Write(value.Key.Psid);
                writer.Write(value.Key.Index);
                writer.Write(value.Value);
            }
            writer.Flush();
        }

        /// <summary>Reads one store's values; a file in another format throws InvalidDataException.</summary>
        internal static List<KeyValuePair<WorkspaceKey, string>> Read(Stream stream, out ushort device, out ushort store)
        {
            BinaryReader reader = new BinaryReader(stream, Encoding.UTF8);
            if (Encoding.ASCII.GetString(reader.ReadBytes(4)) != Magic || reader.ReadUInt16() != Version)
            {
                throw new InvalidDataException("not a store file");
            }
            device = reader.ReadUInt16();
            store = reader.ReadUInt16();
            uint count = reader.ReadUInt32();
            List<KeyValuePair<WorkspaceKey, string>> values = new List<KeyValuePair<WorkspaceKey, string>>();
            for (uint i = 0; i < count; i++)
            {
                WorkspaceKey key = new WorkspaceKey(reader.ReadString(), reader.ReadInt32(), reader.ReadString());
                values.Add(new KeyValuePair<WorkspaceKey, string>(key, reader.ReadString()));
            }
            return values;
        }
    }
}
