using System.Collections.Generic;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>One chip system (a chip with one firmware version) of the configuration database.</summary>
    public class Chip
    {
        public string Name { get; set; }
        public string RomName { get; set; }
        public string SystemVersionLabel { get; set; }
        public string BuildDate { get; set; }
        public string SystemDescription { get; set; }
        public ushort ChipId { get; set; }

        /// <summary>The chip's stores as the database lists them (the blank workspace's stores).</summary>
        internal readonly List<Store> Stores = new List<Store>();

        /// <summary>The chip's subsystems, each with its keys by PSID.</summary>
        internal readonly List<Subsystem> Subsystems = new List<Subsystem>();

        public override string ToString()
        {
            return SystemVersionLabel;
        }
    }

    /// <summary>A group of keys of a chip system.</summary>
    public class Subsystem
    {
        public string Name { get; set; }
        public string Alias { get; set; }
        public SubsystemTypes Type { get; set; }
        public int Version { get; set; }
        public int Layer { get; set; }

        /// <summary>The subsystem's keys by PSID, as read from the database.</summary>
        internal readonly Dictionary<int, Metadata> Keys = new Dictionary<int, Metadata>();

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>One key store of a device; a workspace layer holds its values.</summary>
    public class Store
    {
        public Store(ushort deviceId, ushort storeId, int storeSize, int storeFreeSize, bool paired)
        {
            DeviceId = deviceId;
            StoreId = storeId;
            StoreSize = storeSize;
            StoreFreeSize = storeFreeSize;
            Paired = paired;
        }

        public ushort DeviceId { get; private set; }
        public ushort StoreId { get; private set; }
        public int StoreSize { get; private set; }
        /// <summary>Free bytes, or -1 when unknown.</summary>
        public int StoreFreeSize { get; private set; }
        public bool Paired { get; private set; }
    }
}
