using System;
using TELDEDOR.Hyd.ConfigurationTools;

namespace TELDEDOR.HostTools.ConfigApp.Controls
{
    /// <summary>
    /// One layer of the workspace as the layer filter shows it: its index, its name and the device
    /// store behind it (device id, store id, size, free size, paired).
    /// </summary>
    public class Layer
    {
        /// <summary>
        /// The layer shown before any layers are loaded, and the one the raw-key subsystems edit:
        /// the first store layer, with no store known.
        /// </summary>
        public static readonly Layer Empty = new Layer(LayerIndex.LAYER_1, "Layer 1", 0, 0, 0, -1, false);

        public Layer(LayerIndex index, string name, int deviceId, int storeId, int storeSize, int freeSize, bool paired)
        {
            Index = index;
            Name = name;
            DeviceId = deviceId;
            StoreId = storeId;
            StoreSize = storeSize;
            FreeSize = freeSize;
            Paired = paired;
        }

        public LayerIndex Index { get; private set; }
        public string Name { get; private set; }
        public int DeviceId { get; private set; }
        public int StoreId { get; private set; }
        public int StoreSize { get; private set; }
        public int FreeSize { get; private set; }
        public bool Paired { get; private set; }

        /// <summary>Only the store layers hold values that can be edited.</summary>
        public bool IsStoreLayer
        {
            get { return Index >= LayerIndex.LAYER_1 && Index <= LayerIndex.Highest; }
        }

        public override string ToString()
        {
            return Name;
        }
    }

    public class LayerEventArgs : EventArgs
    {
        public LayerEventArgs(Layer layer)
        {
            Layer = layer;
        }

        public Layer Layer { get; private set; }
    }
}
