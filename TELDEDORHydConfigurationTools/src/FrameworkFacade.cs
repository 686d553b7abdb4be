using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// The configuration workspace of one chip system: key values in layers, read from and written
    /// to HTF text files (<see cref="HtfFile"/>) and binary store folders (<see cref="StoreFile"/>).
    /// <para>The model: mLayers[layer] maps a <see cref="WorkspaceKey"/> (subsystem name, PSID,
    /// index text such as "" or "2" or "1.3") to the key's HTF value text, without "name =".
    /// Layer 0 holds the defaults (the database's, or the device's when mHasDeviceDefaults); layers
    /// 1..15 hold the stores' values, mStores[p] backing layer p + 1. mStores is the chip's store
    /// list: the database's for a blank workspace; a device load replaces it with the device's
    /// stores and their values. Only a layer whose store is on a device (DeviceId &gt; 0) holds values.</para>
    /// A method that fails returns false (or null/"") and leaves its reason in <see cref="GetLastError"/>
    /// and <see cref="MetadataHelpers.LastFrameworkError"/>.
    /// </summary>
    public partial class FrameworkFacade
    {
        private const int HighestLayer = (int)LayerIndex.Highest;

        private readonly List<Chip> mChips;
        private Chip mChip;
        private List<Store> mStores = new List<Store>();
        private bool mHasDeviceDefaults;
        private readonly SortedDictionary<WorkspaceKey, string>[] mLayers = new SortedDictionary<WorkspaceKey, string>[HighestLayer + 1];
        private string mLastError = string.Empty;

        public FrameworkFacade(string sdbPath)
        {
            for (int layer = 0; layer <= HighestLayer; layer++)
            {
                mLayers[layer] = new SortedDictionary<WorkspaceKey, string>();
            }
            try
            {
                mChips = SdbReader.Read(sdbPath);
            }
            catch (Exception ex)
            {
                Fail(ex.Message);
            }
        }

        /// <summary>The chip system the workspace is for, found by its label in this facade's database.</summary>
        public Chip OwningChip
        {
            get { return mChip; }
            set { mChip = value == null ? null : (mChips == null ? null : mChips.Find(c => c.SystemVersionLabel == value.SystemVersionLabel)) ?? value; }
        }

        /// <summary>The last error's text, or "" when the last operation succeeded.</summary>
        public string GetLastError()
        {
            return mLastError;
        }

        /// <summary>Empties every store layer and takes the chip's store list from the database.</summary>
        public bool LoadBlank()
        {
            mLastError = string.Empty;
            if (mChip == null)
            {
                return Fail("No system is selected");
            }
            ClearStoreLayers();
            mStores = new List<Store>(mChip.Stores);
            mHasDeviceDefaults = false;
            return true;
        }

        /// <summary>Refills layer 0 with the database's defaults of these subsystems' keys.</summary>
        public bool ReloadKnownDefaults(List<Subsystem> subsystems)
        {
            mLayers[0].Clear();
            mHasDeviceDefaults = false;
            foreach (Subsystem given in subsystems)
            {
                Subsystem subsystem = Find(given);
                foreach (Metadata key in subsystem.Keys.Values)
                {
                    foreach (KeyValuePair<string, string> value in key.Defaults)
                    {
                        mLayers[0][new WorkspaceKey(subsystem.Name, key.Psid, value.Key)] = value.Value;
                    }
                }
            }
            return true;
        }

        public List<Store> GetStores()
        {
            return new List<Store>(mStores);
        }

        /// <summary>True when layer 0 holds the defaults read from a device rather than the database's.</summary>
        public bool HasDeviceDefaults()
        {
            return mHasDeviceDefaults;
        }

        /// <summary>True when any store layer holds a value.</summary>
        public bool HasValue()
        {
            return mLayers.Skip(1).Any(l => l.Count > 0);
        }

        /// <summary>True when the layer (ALL: any store layer) holds a value of the key, at any index.</summary>
        public bool HasValue(Subsystem subsystem, int psid, int layer)
        {
            if (layer == (int)LayerIndex.ALL)
            {
                return Enumerable.Range(1, HighestLayer).Any(l => HasValue(subsystem, psid, l));
            }
            return layer >= 0 && layer <= HighestLayer && mLayers[layer].Keys.Any(k => k.Psid == psid && k.Subsystem == subsystem.Name);
        }

        public bool HasAnyDefault(Subsystem subsystem, int psid)
        {
            return HasValue(subsystem, psid, 0);
        }

        /// <summary>The key's default as "name = value", or "" when it has none.</summary>
        public string GetDefault(Subsystem subsystem, int psid, int[] indexes)
        {
            return GetValue(subsystem, psid, indexes, 0);
        }

        /// <summary>
        /// The key's value in the layer as "name = value" ("psid = value" for a key the database
        /// doesn't name), or "" when the layer has none. ALL gives the value of the highest layer
        /// holding one, else the default.
        /// </summary>
        public string GetValue(Subsystem subsystem, int psid, int[] indexes, int layer)
        {
            WorkspaceKey key = new WorkspaceKey(subsystem.Name, psid, WorkspaceKey.IndexText(indexes));
            string value = null;
            for (int l = layer == (int)LayerIndex.ALL ? HighestLayer : layer; l >= 0 && l <= HighestLayer && value == null; l--)
            {
                mLayers[l].TryGetValue(key, out value);
                if (layer != (int)LayerIndex.ALL)
                {
                    break;
                }
            }
            return value == null ? string.Empty : KeyName(Find(subsystem), psid) + " = " + value;
        }

        /// <summary>
        /// Sets the key's value in a store layer from HTF text ("value" or "name = value"); empty
        /// text removes the value. The layer names the store, so device and store aren't needed.
        /// </summary>
        public bool SetValue(Subsystem subsystem, int psid, int[] indexes, int device, int store, int layer, string valueHtf)
        {
            mLastError = string.Empty;
            Subsystem known = Find(subsystem);
            string error = CheckLayer(layer);
            if (error != null)
            {
                return Fail(error);
            }
            WorkspaceKey key = new WorkspaceKey(known.Name, psid, WorkspaceKey.IndexText(indexes));
            if (string.IsNullOrWhiteSpace(valueHtf))
            {
                mLayers[layer].Remove(key);
                return true;
            }
            string value = HtfFile.ValueText(known, psid, valueHtf, out error);
            if (value == null)
            {
                return Fail(error);
            }
            mLayers[layer][key] = value;
            return true;
        }

        /// <summary>Raw metadata for each key with a value in the subsystem that the database doesn't describe (all keys of a RawMode subsystem).</summary>
        public Dictionary<int, Metadata> GetPopulatedRawmodeMetadata(Subsystem subsystem)
        {
            Subsystem known = Find(subsystem);
            Dictionary<int, Metadata> result = new Dictionary<int, Metadata>();
            foreach (WorkspaceKey key in mLayers.SelectMany(l => l.Keys))
            {
                if (key.Subsystem == known.Name && !result.ContainsKey(key.Psid)
                    && (known.Type == SubsystemTypes.RawMode || !known.Keys.ContainsKey(key.Psid)))
                {
                    Metadata raw = NetMetadataProvider.KeyOrRaw(known, key.Psid, true);
                    if (raw != null)
                    {
                        result.Add(key.Psid, raw);
                    }
                }
            }
            return result;
        }

        /// <summary>Loads an HTF text file; without merge the store layers are emptied first. A bad file changes nothing.</summary>
        public bool LoadText(string file, bool merge)
        {
            mLastError = string.Empty;
            List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>> values;
            string error = HtfFile.Read(this, file, out values);
            return error != null ? Fail(error) : Apply(values, merge);
        }

        public bool SaveText(string file)
        {
            mLastError = string.Empty;
            try
            {
                HtfFile.Write(this, file);
                return true;
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                return Fail(ex.Message);
            }
        }

        /// <summary>Loads a folder of store files (one per store, see <see cref="StoreFile"/>); without merge the store layers are emptied first.</summary>
        public bool LoadBinary(string folder, bool merge)
        {
            mLastError = string.Empty;
            List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>> values = new List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>>();
            string[] files = Directory.Exists(folder) ? Directory.GetFiles(folder, "*" + StoreFile.Extension) : new string[0];
            if (files.Length == 0)
            {
                return Fail(string.Format(CultureInfo.InvariantCulture, "No store files (*{0}) in '{1}'", StoreFile.Extension, folder));
            }
            foreach (string file in files)
            {
                ushort device, store;
                List<KeyValuePair<WorkspaceKey, string>> storeValues;
                try
                {
                    using (FileStream stream = File.OpenRead(file))
                    {
                        storeValues = StoreFile.Read(stream, out device, out store);
                    }
                }
                catch (Exception ex) when (ex is IOException || ex is InvalidDataException || ex is UnauthorizedAccessException)
                {
                    return Fail(Path.GetFileName(file) + ": " + ex.Message);
                }
                int layer = mStores.FindIndex(s => s.DeviceId == device && s.StoreId == store) + 1;
                if (layer == 0 || CheckLayer(layer) != null)
                {
                    return Fail(string.Format(CultureInfo.InvariantCulture, "{0}: this system has no store 0x{1:X4} on device {2}", Path.GetFileName(file), store, device));
                }
                values.AddRange(storeValues.Select(v => new KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>(layer, v)));
            }
            return Apply(values, merge);
        }

        /// <summary>Writes one store file per store layer holding values into the folder (made if missing).</summary>
        public bool SaveBinary(string folder)
        {
            mLastError = string.Empty;
            try
            {
                Directory.CreateDirectory(folder);
                for (int layer = 1; layer <= HighestLayer; layer++)
                {
                    if (mLayers[layer].Count > 0)
                    {
                        Store store = mStores[layer - 1];
                        using (FileStream stream = File.Create(Path.Combine(folder, StoreFile.FileName(store))))
                        {
                            StoreFile.Write(stream, store.DeviceId, store.StoreId, mLayers[layer]);
                        }
                    }
                }
                return true;
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                return Fail(ex.Message);
            }
        }

        /// <summary>null when the layer can hold values: a store layer whose store is on a device.</summary>
        internal string CheckLayer(int layer)
        {
            if (layer < 1 || layer > HighestLayer)
            {
                return string.Format(CultureInfo.InvariantCulture, "Layer {0} can't be changed", layer);
            }
            if (layer > mStores.Count || mStores[layer - 1].DeviceId == 0)
            {
                return string.Format(CultureInfo.InvariantCulture, "No device store backs layer {0}", layer);
            }
            return null;
        }

        /// <summary>The highest layer that can hold values: where a text file's keys go by default.</summary>
        internal int TextLayer()
        {
            int layer = Math.Min(mStores.Count, HighestLayer);
            while (layer > 1 && CheckLayer(layer) != null)
            {
                layer--;
            }
            return Math.Max(layer, 1);
        }

        /// <summary>The owning chip's subsystem of that name (the given one if the chip has none such).</summary>
        internal Subsystem Find(Subsystem subsystem)
        {
            return (mChip == null ? null : mChip.Subsystems.Find(s => s.Name == subsystem.Name)) ?? subsystem;
        }

        internal Subsystem FindByName(string name)
        {
            return mChip == null ? null : mChip.Subsystems.Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        internal IEnumerable<KeyValuePair<WorkspaceKey, string>> Layer(int layer)
        {
            return mLayers[layer];
        }

        internal static string KeyName(Subsystem subsystem, int psid)
        {
            Metadata key;
            return subsystem.Keys.TryGetValue(psid, out key) ? key.Name : psid.ToString(CultureInfo.InvariantCulture);
        }

        private bool Apply(List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>> values, bool merge)
        {
            if (!merge)
            {
                ClearStoreLayers();
            }
            foreach (KeyValuePair<int, KeyValuePair<WorkspaceKey, string>> value in values)
            {
                mLayers[value.Key][value.Value.Key] = value.Value.Value;
            }
            return true;
        }

        private void ClearStoreLayers()
        {
            for (int layer = 1; layer <= HighestLayer; layer++)
            {
                mLayers[layer].Clear();
            }
        }

        private bool Fail(string error)
        {
            mLastError = error;
            MetadataHelpers.LastFrameworkError = error;
            return false;
        }
    }

    /// <summary>Where a value sits in a workspace layer: subsystem name, PSID and index text ("" or "1" or "1.3").</summary>
    internal struct WorkspaceKey : IComparable<WorkspaceKey>
    {
        internal WorkspaceKey(string subsystem, int psid, string index)
        {
            Subsystem = subsystem;
            Psid = psid;
            Index = index ?? string.Empty;
        }

        internal readonly string Subsystem;
        internal readonly int Psid;
        internal readonly string Index;

        internal static string IndexText(int[] indexes)
        {
            return indexes == null ? string.Empty : string.Join(".", indexes.Select(i => i.ToString(CultureInfo.InvariantCulture)));
        }

        public int CompareTo(WorkspaceKey other)
        {
            int result = string.CompareOrdinal(Subsystem, other.Subsystem);
            result = result != 0 ? result : Psid.CompareTo(other.Psid);
            return result != 0 ? result : string.CompareOrdinal(Index, other.Index);
        }
    }
}
