using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using VirtualChip;
using DeviceChip = VirtualChip.Chip;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// The workspace's device side: reading the keys from a chip's stores, writing them back and
    /// creating a store. The chip is reached through its connection string; each of its stores
    /// holds its values in the binary store format (<see cref="StoreFile"/>).
    /// </summary>
    public partial class FrameworkFacade
    {
        /// <summary>The device number of each store location: 2 SMEM and 4 MTP as the database numbers them, 5 and 6 for the serial and memory-mapped flashes.</summary>
        private static readonly Dictionary<DeviceNvsTypes, int> LocationDevices = new Dictionary<DeviceNvsTypes, int>
        {
            { DeviceNvsTypes.DeviceNvsRam, 2 },
            { DeviceNvsTypes.DeviceNvsFs, 4 },
            { DeviceNvsTypes.DeviceNvsSqifi, 5 },
            { DeviceNvsTypes.DeviceNvsMm, 6 },
        };

        private const int EepromDevice = 15;

        /// <summary>Reads every store of the chip into the layers; with merge the workspace's values stay where the device has none.</summary>
        public bool LoadFromDeviceUenergy(string connection, bool merge)
        {
            return LoadFromDevice(connection, merge, s => true);
        }

        public bool LoadFromDeviceHydEeprom(string connection, bool merge)
        {
            return LoadFromDevice(connection, merge, s => true);
        }

        /// <summary>Reads the chip's stores on that location (dev_cfg and PS) into the layers, replacing the workspace's values.</summary>
        public bool LoadFromDeviceHydCrs(string connection, DeviceNvsTypes location)
        {
            return LoadFromDevice(connection, false, s => s.Device == LocationDevices[location]);
        }

        /// <summary>Writes each store layer into the chip's store; with merge the chip's other values stay.</summary>
        public bool SaveToDeviceUenergy(string connection, bool merge)
        {
            DeviceChip chip = OpenChip(connection);
            return chip != null && SaveToDevice(chip, merge);
        }

        /// <summary>Writes the EEPROM store as an EEPROM of 2^sizeExp bytes at the I2C address mask.</summary>
        public bool SaveToDeviceHydEeprom(string connection, int sizeExp, int i2cMask)
        {
            DeviceChip chip = OpenChip(connection);
            if (chip == null)
            {
                return false;
            }
            int size = 1 << sizeExp;
            if (size > chip.Capacity)
            {
                return Fail(string.Format(CultureInfo.InvariantCulture, "An EEPROM of {0} bytes is bigger than the device's {1} bytes", size, chip.Capacity));
            }
            foreach (ChipStore eeprom in chip.Stores.Where(s => s.Device == EepromDevice))
            {
                eeprom.Size = size;
            }
            chip.I2cMask = i2cMask;
            return SaveToDevice(chip, false);
        }

        /// <summary>Replaces dev_cfg and PS on the chip, then resets it if asked.</summary>
        public bool SaveToDeviceHydCrs(string connection, bool resetAfter)
        {
            DeviceChip chip = OpenChip(connection);
            if (chip == null || !SaveToDevice(chip, false))
            {
                return false;
            }
            if (resetAfter)
            {
                chip.Resets++;
                chip.Save();
            }
            return true;
        }

        /// <summary>Adds an empty store to the chip; the chip refuses an id already used or a store that doesn't fit.</summary>
        public bool CreateKeyStore(string connection, DeviceNvsTypes location, int storeId, int sizeBytes, int appId, bool paired)
        {
            DeviceChip chip = OpenChip(connection);
            if (chip == null)
            {
                return false;
            }
            string error = chip.CreateStore(LocationDevices[location], storeId, sizeBytes, appId, paired);
            return error == null || Fail(error);
        }

        private DeviceChip OpenChip(string connection)
        {
            mLastError = string.Empty;
            string error;
            DeviceChip chip = DeviceChip.Open(connection, out error);
            if (chip == null)
            {
                Fail(error);
            }
            return chip;
        }

        private bool LoadFromDevice(string connection, bool merge, System.Func<ChipStore, bool> wanted)
        {
            DeviceChip chip = OpenChip(connection);
            if (chip == null)
            {
                return false;
            }
            List<ChipStore> stores = chip.Stores.Where(wanted).Take(HighestLayer).ToList();
            List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>> values = new List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>>();
            for (int p = 0; p < stores.Count; p++)
            {
                List<KeyValuePair<WorkspaceKey, string>> storeValues;
                string error = ReadStore(stores[p], out storeValues);
                if (error != null)
                {
                    return Fail(error);
                }
                values.AddRange(storeValues.Select(v => new KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>(p + 1, v)));
            }
            // The workspace's values move with their stores to the device's store order.
            SortedDictionary<WorkspaceKey, string>[] kept = new SortedDictionary<WorkspaceKey, string>[HighestLayer + 1];
            for (int p = 0; merge && p < mStores.Count && p < HighestLayer; p++)
            {
                int at = stores.FindIndex(s => s.Device == mStores[p].DeviceId && s.Id == mStores[p].StoreId);
                if (at >= 0)
                {
                    kept[at + 1] = mLayers[p + 1];
                }
            }
            for (int layer = 1; layer <= HighestLayer; layer++)
            {
                mLayers[layer] = kept[layer] ?? new SortedDictionary<WorkspaceKey, string>();
            }
            mStores = stores.Select(s => new Store((ushort)s.Device, (ushort)s.Id, s.Size, s.Size - s.Data.Length, s.Paired)).ToList();
            mHasDeviceDefaults = true;
            return Apply(values, true);
        }

        /// <summary>Writes every store layer to the chip's store of the same device and id, all or none.</summary>
        private bool SaveToDevice(DeviceChip chip, bool merge)
        {
            List<KeyValuePair<ChipStore, byte[]>> contents = new List<KeyValuePair<ChipStore, byte[]>>();
            for (int p = 0; p < mStores.Count && p < HighestLayer; p++)
            {
                Store store = mStores[p];
                if (store.DeviceId == 0)
                {
                    continue;
                }
                ChipStore target = chip.Find(store.DeviceId, store.StoreId);
                if (target == null)
                {
                    return Fail(string.Format(CultureInfo.InvariantCulture, "The device has no store 0x{0:X4} on device {1}", store.StoreId, store.DeviceId));
                }
                SortedDictionary<WorkspaceKey, string> storeValues = new SortedDictionary<WorkspaceKey, string>();
                if (merge)
                {
                    List<KeyValuePair<WorkspaceKey, string>> onChip;
                    string error = ReadStore(target, out onChip);
                    if (error != null)
                    {
                        return Fail(error);
                    }
                    onChip.ForEach(v => storeValues[v.Key] = v.Value);
                }
                foreach (KeyValuePair<WorkspaceKey, string> value in mLayers[p + 1])
                {
                    storeValues[value.Key] = value.Value;
                }
                using (MemoryStream stream = new MemoryStream())
                {
                    StoreFile.Write(stream, store.DeviceId, store.StoreId, storeValues);
                    contents.Add(new KeyValuePair<ChipStore, byte[]>(target, stream.ToArray()));
                }
            }
            string writeError = chip.Write(contents);
            return writeError == null || Fail(writeError);
        }

        /// <summary>The values a chip's store holds (none while it is empty); returns the error, or null.</summary>
        private static string ReadStore(ChipStore store, out List<KeyValuePair<WorkspaceKey, string>> values)
        {
            values = new List<KeyValuePair<WorkspaceKey, string>>();
            if (store.Data.Length == 0)
            {
                return null;
            }
            try
            {
                ushort device, id;
                values = StoreFile.Read(new MemoryStream(store.Data), out device, out id);
                return null;
            }
            catch (System.Exception ex) when (ex is IOException || ex is InvalidDataException)
            {
                return string.Format(CultureInfo.InvariantCulture, "Store 0x{0:X4} on the device: {1}", store.Id, ex.Message);
            }
        }
    }
}
