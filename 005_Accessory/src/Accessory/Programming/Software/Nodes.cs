using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using InTheHand.Net;

namespace Accessory.Programming.Software
{
    /// <summary>
    /// Base of the tree nodes: the text and icon every level shows, with change notification so the
    /// tree and the upgrade list follow updates.
    /// </summary>
    public abstract class NodeBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        private string text, iconPath;
        public string Text { get => text; set => Set(ref text, value); }
        public string IconPath { get => iconPath; set => Set(ref iconPath, value); }
    }

    /// <summary>The computer: top of the device tree.</summary>
    public class RootNode : NodeBase
    {
        public ObservableCollection<TypeNode> Types { get; } = new ObservableCollection<TypeNode>();
    }

    /// <summary>A connection type ("USB" or "BLUETOOTH").</summary>
    public class TypeNode : NodeBase
    {
        public ObservableCollection<GroupNode> Groups { get; } = new ObservableCollection<GroupNode>();
    }

    /// <summary>
    /// A product under USB (ProductID, upgrade packages, its devices), a radio under BLUETOOTH
    /// (BtAddress), or the configured device whose components the Configuration tree lists.
    /// </summary>
    public class GroupNode : NodeBase
    {
        private TypeNode parent;
        private int productID;
        private List<PackageInfo> upakList;
        private BluetoothAddress btAddress;
        public TypeNode Parent { get => parent; set => Set(ref parent, value); }
        public int ProductID { get => productID; set => Set(ref productID, value); }
        public List<PackageInfo> UpakList { get => upakList; set => Set(ref upakList, value); }
        public BluetoothAddress BtAddress { get => btAddress; set => Set(ref btAddress, value); }
        public ObservableCollection<DeviceNode> Devices { get; } = new ObservableCollection<DeviceNode>();
    }

    /// <summary>
    /// One attached device (its COM port and product), with the upgrade state the Upgrade and
    /// RetrieveLog lists bind to; also a codeplug component in the Configuration tree.
    /// </summary>
    public class DeviceNode : NodeBase
    {
        private string portName, version, imagePath, statusMessage;
        private GroupNode product;
        private double progressValue;
        private bool isDeviceUpgrading, isDeviceUpgraded;
        private int errorNumber;
        private ulong timeElapsed;
        public string PortName { get => portName; set => Set(ref portName, value); }
        public string Version { get => version; set => Set(ref version, value); }
        public string ImagePath { get => imagePath; set => Set(ref imagePath, value); }
        public string StatusMessage { get => statusMessage; set => Set(ref statusMessage, value); }
        public GroupNode Product { get => product; set => Set(ref product, value); }
        public double ProgressValue { get => progressValue; set => Set(ref progressValue, value); }
        public bool IsDeviceUpgrading { get => isDeviceUpgrading; set => Set(ref isDeviceUpgrading, value); }
        public bool IsDeviceUpgraded { get => isDeviceUpgraded; set => Set(ref isDeviceUpgraded, value); }
        public int ErrorNumber { get => errorNumber; set => Set(ref errorNumber, value); }
        public ulong TimeElapsed { get => timeElapsed; set => Set(ref timeElapsed, value); }
    }
}
