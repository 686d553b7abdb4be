// Stand-in for a configurable chip on the far side of a transport (the chip and its transport
// library can't be had here). A chip is a folder, one per port, under the folder that the
// VIRTUALCHIP_DIR environment variable names. Its chip.txt holds the chip id, the bytes its
// non-volatile memory has room for, and its stores (device number as the configuration database
// numbers devices, store id, size, linked application id, paired); each store's contents lie
// beside it in store_<device>_<id>.bin, a binary store file such as File->Save Keys to->Binary
// writes. Whatever is written is kept there and read back, and the refusals (a store that
// doesn't fit, an id already used) come from that state.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace VirtualChip
{
    /// <summary>One key store on the chip.</summary>
    public sealed class ChipStore
    {
        public int Device { get; set; }
        public int Id { get; set; }
        public int Size { get; set; }
        public int AppId { get; set; }
        public bool Paired { get; set; }
        public byte[] Data { get; set; } = new byte[0];

        internal string FileName => string.Format(CultureInfo.InvariantCulture, "store_{0}_{1:X4}.bin", Device, Id);
    }

    public sealed class Chip
    {
        /// <summary>The environment variable naming the folder that holds one folder per port.</summary>
        public const string FolderSetting = "VIRTUALCHIP_DIR";

        public string Folder { get; private set; }
        public ushort Id { get; set; }
        /// <summary>Bytes of non-volatile memory the stores may take together.</summary>
        public int Capacity { get; set; }
        public int I2cMask { get; set; }
        /// <summary>How often the chip was reset after a write.</summary>
        public int Resets { get; set; }
        public List<ChipStore> Stores { get; } = new List<ChipStore>();
        readonly List<string> mComments = new List<string>();

        /// <summary>
        /// The port a connection string names: HCIPORT= or HIFID= where given, otherwise its last
        /// word (less any "NAME=").
        /// </summary>
        public static string PortOf(string aConnection)
        {
            Match m = Regex.Match(aConnection ?? "", @"(?:HCIPORT|HIFID)=([^\s;]+)");
            if (m.Success)
            {
                return m.Groups[1].Value;
            }
            string last = (aConnection ?? "").Split(new[] { ' ', ';' }, StringSplitOptions.RemoveEmptyEntries).LastOrDefault() ?? "";
            return last.Substring(last.LastIndexOf('=') + 1);
        }

        /// <summary>
        /// The chip on the connection, or null with the reason in aError when no chip answers there.
        /// </summary>
        public static Chip Open(string aConnection, out string aError)
        {
            aError = null;
            string root = Environment.GetEnvironmentVariable(FolderSetting);
            string port = PortOf(aConnection);
            string folder = string.IsNullOrEmpty(root) || port.Length == 0 ? null : Path.Combine(root, port);
            if (folder == null || !File.Exists(Path.Combine(folder, "chip.txt")))
            {
                aError = string.Format(CultureInfo.InvariantCulture, "No device answers on \"{0}\" ({1}={2}).", aConnection, FolderSetting, root);
                return null;
            }
            Chip chip = new Chip { Folder = folder };
            foreach (string line in File.ReadAllLines(Path.Combine(folder, "chip.txt")))
            {
                string[] w = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (w.Length > 0 && w[0].StartsWith("#", StringComparison.Ordinal))
                {
                    chip.mComments.Add(line);
                }
                if (w.Length < 2)
                {
                    continue;
                }
                switch (w[0])
                {
                    case "id": chip.Id = (ushort)Number(w[1]); break;
                    case "capacity": chip.Capacity = Number(w[1]); break;
                    case "i2cmask": chip.I2cMask = Number(w[1]); break;
                    case "resets": chip.Resets = Number(w[1]); break;
                    case "store":
                        ChipStore s = new ChipStore { Device = Number(w[1]), Id = Number(w[2]), Size = Number(w[3]), AppId = Number(w[4]), Paired = w[5] != "0" };
                        string data = Path.Combine(folder, s.FileName);
                        s.Data = File.Exists(data) ? File.ReadAllBytes(data) : new byte[0];
                        chip.Stores.Add(s);
                        break;
                }
            }
            return chip;
        }

        static int Number(string aText)
        {
            return aText.StartsWith("0x", StringComparison.OrdinalIgnoreCase)
                ? int.Parse(aText.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
                : int.Parse(aText, CultureInfo.InvariantCulture);
        }

        public int FreeBytes => Capacity - Stores.Sum(s => s.Size);

        public ChipStore Find(int aDevice, int aId)
        {
            return Stores.FirstOrDefault(s => s.Device == aDevice && s.Id == aId);
        }

        /// <summary>Adds an empty store; returns null, or why the chip refuses it.</summary>
        public string CreateStore(int aDevice, int aId, int aSize, int aAppId, bool aPaired)
        {
            if (Stores.Any(s => s.Id == aId))
            {
                return string.Format(CultureInfo.InvariantCulture, "Store id 0x{0:X4} is already used on the device.", aId);
            }
            if (aSize > FreeBytes)
            {
                return string.Format(CultureInfo.InvariantCulture, "A store of {0} bytes doesn't fit: the device has {1} bytes free.", aSize, FreeBytes);
            }
            Stores.Add(new ChipStore { Device = aDevice, Id = aId, Size = aSize, AppId = aAppId, Paired = aPaired });
            Save();
            return null;
        }

        /// <summary>Replaces the stores' contents, all or none; returns null, or why they don't fit.</summary>
        public string Write(IEnumerable<KeyValuePair<ChipStore, byte[]>> aContents)
        {
            foreach (KeyValuePair<ChipStore, byte[]> c in aContents)
            {
                if (c.Value.Length > c.Key.Size)
                {
                    return string.Format(CultureInfo.InvariantCulture, "{0} bytes don't fit in store 0x{1:X4} of {2} bytes on the device.", c.Value.Length, c.Key.Id, c.Key.Size);
                }
            }
            foreach (KeyValuePair<ChipStore, byte[]> c in aContents)
            {
                c.Key.Data = c.Value;
            }
            Save();
            return null;
        }

        /// <summary>Writes the chip's state back to its folder.</summary>
        public void Save()
        {
            List<string> lines = new List<string>(mComments)
            {
                string.Format(CultureInfo.InvariantCulture, "id 0x{0:X4}", Id),
                "capacity " + Capacity.ToString(CultureInfo.InvariantCulture),
                "i2cmask " + I2cMask.ToString(CultureInfo.InvariantCulture),
                "resets " + Resets.ToString(CultureInfo.InvariantCulture),
            };
            foreach (ChipStore s in Stores)
            {
                lines.Add(string.Format(CultureInfo.InvariantCulture, "store {0} 0x{1:X4} {2} {3} {4}", s.Device, s.Id, s.Size, s.AppId, s.Paired ? 1 : 0));
                File.WriteAllBytes(Path.Combine(Folder, s.FileName), s.Data);
            }
            File.WriteAllLines(Path.Combine(Folder, "chip.txt"), lines);
        }
    }
}
